''' <summary>
''' LLRPControl_New against the reader stand-in: identity, antennas, the scan cycle, the seen-tag filter
''' and writing a tag.
''' </summary>
<Collection("station")>
Public Class ReaderTests
    Implements IDisposable

    Private ReadOnly Reader As New LLRPControl_New("127.0.0.1")
    ''' <summary>
    ''' These lists are filled from the reader's events, which may arrive on other threads, so every
    ''' read and write takes a lock on the list itself.
    ''' </summary>
    Private ReadOnly States As New List(Of LLRPControl_New.CtrlState)
    Private ReadOnly Seen As New List(Of LLRPControl_New.TagActivity)
    ''' <summary>
    ''' Each entry is one write response: the success flag, the returned data and the message, in
    ''' that order.
    ''' </summary>
    Private ReadOnly Written As New List(Of Object())

    Public Sub New()
        ' Only antenna 1 is enabled at the start, so a tag the tests place at antenna 2 stays
        ' unseen until antenna 2 is enabled too.
        Reader.SetAntennaConfiguration(1, True, 22, -70)
        AddHandler Reader.StatusChange, Sub(s, state)
                                            SyncLock States : States.Add(state) : End SyncLock
                                        End Sub
        AddHandler Reader.TagsObserved, Sub(s, tags)
                                            SyncLock Seen : Seen.AddRange(tags.Cast(Of LLRPControl_New.TagActivity)) : End SyncLock
                                        End Sub
        AddHandler Reader.WriteDataResponse, Sub(s, ok, data, message)
                                                 SyncLock Written : Written.Add({ok, data, message}) : End SyncLock
                                             End Sub
        Reader.Start()
        Assert.True(StandIns.WaitUntil(Function() Reader.IsConnected AndAlso Reader.IsIdle))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Reader.ShutdownWithWait(2000)
    End Sub

    Private Function SeenCount() As Integer
        SyncLock Seen : Return Seen.Count : End SyncLock
    End Function

    ''' <summary>
    ''' This is true once the given states occur in this order among everything recorded since the
    ''' constructor, with gaps allowed, within 20 seconds. For recorded Idle, Running, Idle,
    ''' RunningQuickScan and the sequence Idle, RunningQuickScan, the first Idle moves the match to
    ''' 1, Running and the second Idle are passed over, and RunningQuickScan completes it.
    ''' </summary>
    Private Function Reached(ParamArray sequence As LLRPControl_New.CtrlState()) As Boolean
        Return StandIns.WaitUntil(Function()
                                      SyncLock States
                                          Dim at As Integer = 0
                                          For Each state In States
                                              If at < sequence.Length AndAlso state = sequence(at) Then at += 1
                                          Next
                                          Return at = sequence.Length
                                      End SyncLock
                                  End Function, 20000)
    End Function

    ''' <summary>Writes the EPC and returns the one response that follows, over two inventory rounds.</summary>
    Private Function WriteTag(epc As String) As Object()
        ' The list is cleared first so that responses from an earlier write in the same test do
        ' not count.
        Written.Clear()
        ' This splits 24 hex digits into six 16-bit words of four digits each:
        ' 000000000000000000000305 gives five zero words and 0x0305. A shorter string throws.
        Dim words As UShort() = Enumerable.Range(0, 6).Select(Function(i) Convert.ToUInt16(epc.Substring(4 * i, 4), 16)).ToArray()
        ' The 0x3000 word appears ahead of the 24 EPC digits in GetHexStringFull, as the
        ' assertions below expect.
        Reader.StartWriteTag(1, 5000, EPCEncodingFactory.Create(&H3000US, words))
        Assert.True(StandIns.WaitUntil(Function() Written.Count > 0))
        ' A condition that never holds just waits the full 2.5 seconds, so a second response
        ' arriving late makes Assert.Single fail.
        StandIns.WaitUntil(Function() False, 2500)
        Return Assert.Single(Written)
    End Function

    <Fact>
    Public Sub TheReaderReportsItsIdentityAndReadsOnlyEnabledAntennas()
        Assert.Equal("IMPINJ", Reader.MfrName)
        Assert.Equal("REV_C_2", Reader.ModelName)
        Assert.NotEqual("UNCONFIGURED", Reader.FirmwareVersion)
        Assert.NotEmpty(Reader.SerialNumber)
        Assert.Matches("^MAC48-([0-9A-F]{2}-){5}[0-9A-F]{2}$", Reader.Id)
        Assert.Equal(Reader.SerialNumber & "_" & Reader.Id, Reader.ActivationKey)
        Assert.True(Reader.IsValidAntennaId(Reader.NumAntennas))
        Assert.False(Reader.IsValidAntennaId(Reader.NumAntennas + 1))

        ' Antenna 2 is configured but disabled: it still counts in the antenna list and keeps its
        ' 20 dBm, while antenna 3, never configured, reports a sensitivity of 0.
        Reader.SetAntennaConfiguration(2, False, 20, -60)
        Assert.Equal(2, Reader.GetAntennaList().Count)
        Assert.Equal(20.0, Reader.GetAntennaTxPower(2))
        Assert.Equal(0, Reader.GetAntennaRxSensitivity(3))
        Reader.SetRFIDConfig(LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M4, LLRPControl_New.RFIDMode.RFIDSession.Session2, LLRPControl_New.RFIDMode.RFIDSearchMode.Reader_Selected)
        ' ToString lists the mode, then the search mode, then the session, which is not the order
        ' in which SetRFIDConfig takes them.
        Assert.Equal("DenseReader_M4, Reader_Selected, Session2", Reader.GetRFIDConfig().ToString())

        StandIns.Field("add 000000000000000000000202 E2003412012345678900B001 2")
        Try
            Reader.EnableRead()
            Assert.True(Reached(LLRPControl_New.CtrlState.Running))
            ' While antenna 2 is still disabled, 2.5 seconds without any report is the expected
            ' outcome.
            Assert.False(StandIns.WaitUntil(Function() SeenCount() > 0, 2500))
            Reader.SetAntennaConfiguration(2, True, 20, -60)
            Reader.ChangeAntennaConfig()
            Assert.True(StandIns.WaitUntil(Function() SeenCount() > 0))
            Assert.Equal(2, Seen(0).Antenna)
        Finally
            StandIns.Field("remove 000000000000000000000202")
        End Try
    End Sub

    <Fact>
    Public Sub ATagIsReportedOnceUntilTheFilterIsCleared()
        StandIns.Field("add 000000000000000000000203 E2003412012345678900B002 1")
        Try
            Reader.EnableRead()
            Assert.True(StandIns.WaitUntil(Function() SeenCount() = 1))
            Assert.Equal("3000000000000000000000000203", Seen(0).EPCTag.GetHexStringFull())
            Assert.Equal("E200 3412 0123 4567 8900 B002", Seen(0).SerializedTIDString())
            Assert.False(StandIns.WaitUntil(Function() SeenCount() > 1, 2500))
            Reader.ClearInventoryFilter()
            Assert.True(StandIns.WaitUntil(Function() SeenCount() = 2))
        Finally
            StandIns.Field("remove 000000000000000000000203")
        End Try
    End Sub

    <Fact>
    Public Sub DisablingReadStartsTheIdleCycleAndAQuickScanWithTagsBecomesAMuster()
        ' Short intervals let the idle, quick-scan and muster cycle fit within the 20-second wait
        ' of Reached.
        Reader.IdleInterval = 300
        Reader.QuickScanInterval = 2500
        Reader.MusterScanInterval = 2500
        Assert.True(Reader.DisableReadWithWait())
        Reader.EnableRead()
        Assert.True(Reached(LLRPControl_New.CtrlState.Running))
        Assert.True(Reader.DisableReadWithWait())
        StandIns.Field("add 000000000000000000000204 E2003412012345678900B003 1")
        Try
            ' Reached matches over the whole state history, so only the order counts: after the
            ' tag appears come an idle spell, a quick scan, another idle spell and then a muster
            ' scan.
            Assert.True(Reached(LLRPControl_New.CtrlState.Idle, LLRPControl_New.CtrlState.RunningQuickScan, LLRPControl_New.CtrlState.Idle, LLRPControl_New.CtrlState.RunningMusterScan))
            StandIns.Field("quit")
            Assert.True(Reached(LLRPControl_New.CtrlState.RunningMusterScan, LLRPControl_New.CtrlState.Faulted))
            StandIns.Reader = StandIns.Start("Reader", "", StandIns.ReaderLog)
        Finally
            StandIns.Field("remove 000000000000000000000204")
        End Try
        ' The muster goes on after the reconnect and ends as a muster does.
        Assert.True(Reached(LLRPControl_New.CtrlState.RunningMusterScan, LLRPControl_New.CtrlState.Faulted, LLRPControl_New.CtrlState.RunningMusterScan, LLRPControl_New.CtrlState.Idle))
    End Sub

    <Fact>
    Public Sub WritingTheOneTagInTheFieldRewritesItsEpc()
        StandIns.Field("add 000000000000000000000205 E2003412012345678900B004 1")
        Try
            Dim result As Object() = WriteTag("000000000000000000000305")
            Assert.True(CBool(result(0)), CStr(result(2)))
            Assert.Equal("3000000000000000000000000305", CType(result(1), EPCEncoding).GetHexStringFull())
            Dim listed As Integer = StandIns.Lines(StandIns.ReaderLog, "000000000000000000000305")
            StandIns.Field("list")
            Assert.True(StandIns.WaitUntil(Function() StandIns.Lines(StandIns.ReaderLog, "000000000000000000000305") > listed))
        Finally
            StandIns.Field("remove 000000000000000000000305")
            StandIns.Field("remove 000000000000000000000205")
        End Try
    End Sub

    <Fact>
    Public Sub WritingFailsWithNoTagOrSeveralTags()
        Dim result As Object() = WriteTag("000000000000000000000306")
        Assert.False(CBool(result(0)))
        Assert.Equal("No tag found", result(2))

        StandIns.Field("add 000000000000000000000206 E2003412012345678900B005 1")
        StandIns.Field("add 000000000000000000000207 E2003412012345678900B006 1")
        Try
            result = WriteTag("000000000000000000000306")
            Assert.False(CBool(result(0)))
            Assert.StartsWith("Multiple tags detected", CStr(result(2)))
        Finally
            StandIns.Field("remove 000000000000000000000206")
            StandIns.Field("remove 000000000000000000000207")
        End Try
    End Sub
End Class
