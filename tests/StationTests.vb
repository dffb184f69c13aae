''' <summary>
''' The station window as the operator uses it, against the SAP and reader stand-ins.
''' </summary>
<Collection("station")>
Public Class StationTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new window, since xUnit builds a new class instance per test; Dispose
    ''' closes it unless the test already did.
    ''' </summary>
    Private Station As frmMain

    Private Function Ctl(name As String) As Control
        ' This looks only among the form's top-level controls; a name that is not found there
        ' gives Nothing.
        Return Station.Controls(name)
    End Function

    Private Sub Click(name As String)
        CType(Ctl(name), Button).PerformClick()
    End Sub

    Private Function Lookups() As Integer
        Return StandIns.Lines(StandIns.SapLog, "CALL TH_POINT_LIST")
    End Function

    Private Sub Open(Optional waitRunning As Boolean = True, Optional sapPort As Integer = StandIns.SapPort)
        StandIns.PointSettingsHere()
        ' The port is set before the window is created, so the new window connects to it.
        App.Configuration.HostServerPort = sapPort
        Station = New frmMain
        Station.Show()
        If waitRunning Then Assert.True(StandIns.WaitUntil(Function() Ctl("lblReaderState").Text = "READER STATUS: RUNNING"))
    End Sub

    Private Sub Reopen()
        Station.Close()
        Open()
    End Sub

    Private Function StationReader() As LLRPControl_New
        ' This reads the window's non-public Reader field, so the tests can inspect the reader
        ' that the window configured.
        Return CType(GetType(frmMain).GetField("Reader", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Station), LLRPControl_New)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Station IsNot Nothing AndAlso Not Station.IsDisposed Then Station.Close()
    End Sub

    <Fact>
    Public Sub StartingTheStationShowsSapAndReaderOk()
        Open()
        Assert.Equal("Yardstick Robot Send Sanding Program", Station.Text)
        Assert.Equal("SAP STATUS: OK", Ctl("lblSAPStatus").Text)
        Assert.Equal("RFID-SENSOR: OK", Ctl("lblReaderStatus").Text)
    End Sub

    <Fact>
    Public Sub WithoutSapTheStationShowsUnavailableAndAnErrorBox()
        Dim boxes As New List(Of String)
        Using StandIns.CloseBoxes(boxes)
            Open(waitRunning:=False, sapPort:=StandIns.SapPort + 1)
        End Using
        Assert.Equal("SAP STATUS: UNAVAILABLE", Ctl("lblSAPStatus").Text)
        Assert.Equal(Color.Red, Ctl("lblSAPStatus").BackColor)
        Assert.Single(boxes)
    End Sub

    <Fact>
    Public Sub ABarcodeIsLookedUpAndConfirmedAndAnUnknownOneSendsNothing()
        Open()
        Ctl("txtBarCode").Text = "4712"
        Click("btnGetSandRueck")
        Assert.Equal("0000081235", Ctl("lblGetSandRueckStatus").Text)
        Assert.Equal("Rückmeldung erfolgreich.", Ctl("lblConfirmationRslt").Text)
        Assert.True(StandIns.WaitUntil(Function() StandIns.Lines(StandIns.SapLog, "0000081235 confirmed") > 0))
        Dim confirmations As Integer = StandIns.Lines(StandIns.SapLog, "CALL ZRFC_PM_DATA_TRANSMISSION")

        Ctl("txtBarCode").Text = "9999"
        Click("btnGetSandRueck")
        Assert.Equal("", Ctl("lblGetSandRueckStatus").Text)
        Assert.Equal(confirmations, StandIns.Lines(StandIns.SapLog, "CALL ZRFC_PM_DATA_TRANSMISSION"))
    End Sub

    <Fact>
    Public Sub SendingAConfirmedNumberAgainFailsAndShowsTheError()
        Open()
        Ctl("txtBarCode").Text = "4800"
        Click("btnGetSandRueck")
        Click("btnConfirmSandingNbr")
        Assert.Equal("Rückmeldung fehlgeschlagen.", Ctl("lblConfirmationRslt").Text)
        Assert.Equal("E", Ctl("lblErrTypeRslt").Text)
        Assert.Equal("003", Ctl("lblErrorNbrRslt").Text)
        Assert.Contains("0000081301", Ctl("lblErrorMsgRslt").Text)
        Assert.True(Ctl("lblErrTypeRslt").Visible AndAlso Ctl("lblErrorNbr").Visible AndAlso Ctl("lblErrorMsgRslt").Visible)
    End Sub

    <Fact>
    Public Sub ResetClearsTheFieldsAndHidesTheError()
        Open()
        Ctl("txtBarCode").Text = "4711"
        Click("btnConfirmSandingNbr")
        Assert.True(Ctl("lblErrTypeRslt").Visible)
        Click("btnClear")
        Assert.Equal("Empfangsversuch 1 noch nicht starten.", Ctl("lblGetSandRueckStatus").Text)
        Assert.Equal("", Ctl("txtBarCode").Text)
        Assert.Equal("", Ctl("lblConfirmationRslt").Text)
        Assert.False(Ctl("lblErrTypeRslt").Visible OrElse Ctl("lblErrorNbr").Visible OrElse Ctl("lblErrorMsgRslt").Visible)
    End Sub

    <Fact>
    Public Sub ExitClosesTheWindowAndStopsTheReader()
        Open()
        ' The reader is taken before Exit, because the window is disposed afterwards.
        Dim reader As LLRPControl_New = StationReader()
        Click("btnExit")
        Assert.True(Station.IsDisposed)
        Assert.False(reader.IsConnected)
    End Sub

    <Fact>
    Public Sub ATagAtTheReaderIsLookedUpOnceWhileInView()
        Open()
        ' The EPC's last word, 0x1267, is 4711 in decimal, which the window shows as the barcode;
        ' 0x270F gives 9999 in the same way further down.
        StandIns.Field("add 000000000000000000001267 E2003412012345678900A001 1")
        Try
            Assert.True(StandIns.WaitUntil(Function() Ctl("lblConfirmationRslt").Text = "Rückmeldung erfolgreich."))
            Assert.Equal("4711", Ctl("txtBarCode").Text)
            Assert.Equal("0000081234", Ctl("lblGetSandRueckStatus").Text)
            ' With the tag still in view for three more seconds, exactly one lookup for 4711 shows
            ' that the tag is not looked up again on each read.
            StandIns.WaitUntil(Function() False, 3000)
            Assert.Equal(1, StandIns.Lines(StandIns.SapLog, "BARCODE_NUMBER=4711"))
        Finally
            StandIns.Field("remove 000000000000000000001267")
        End Try
    End Sub

    <Fact>
    Public Sub ATagThatIsNo96BitEpcOrSeveralTagsStartNoLookup()
        Dim before As Integer = Lookups()
        ' 32 hex digits make a 128-bit EPC rather than the 24 digits of a 96-bit one, so the
        ' window shows NO TAG and looks nothing up.
        StandIns.Field("add 0000000000000000000000000000ABCD E2003412012345678900A002 1")
        Try
            Open()
            Assert.True(StandIns.WaitUntil(Function() Ctl("txtBarCode").Text = "NO TAG"))
        Finally
            StandIns.Field("remove 0000000000000000000000000000ABCD")
        End Try

        Dim boxes As New List(Of String)
        StandIns.Field("add 000000000000000000001268 E2003412012345678900A003 1")
        StandIns.Field("add 000000000000000000001269 E2003412012345678900A004 1")
        Try
            Using StandIns.CloseBoxes(boxes)
                ' Two tags in view at once raise one message box; the extra 1.5 seconds inside
                ' CloseBoxes would catch a second one.
                Reopen()
                Assert.True(StandIns.WaitUntil(Function() boxes.Count > 0))
                StandIns.WaitUntil(Function() False, 1500)
            End Using
        Finally
            StandIns.Field("remove 000000000000000000001268")
            StandIns.Field("remove 000000000000000000001269")
        End Try
        Assert.Equal("EXCEPTION: Tag(s) Detected at OPG", Assert.Single(boxes))
        Assert.Equal(before, Lookups())
    End Sub

    <Fact>
    Public Sub TheReaderStatusFollowsTheReaderDroppingAndComingBack()
        Open()
        StandIns.Field("quit")
        Assert.True(StandIns.WaitUntil(Function() Ctl("lblReaderStatus").Text = "RFID-SENSOR: UNAVAILABLE"))
        StandIns.Reader = StandIns.Start("Reader", "", StandIns.ReaderLog)
        Assert.True(StandIns.WaitUntil(Function() Ctl("lblReaderStatus").Text = "RFID-SENSOR: OK"))
        Assert.Equal("READER STATUS: RUNNING", Ctl("lblReaderState").Text)
        StandIns.Field("add 00000000000000000000270F E2003412012345678900A005 1")
        Try
            Assert.True(StandIns.WaitUntil(Function() Ctl("txtBarCode").Text = "9999"))
        Finally
            StandIns.Field("remove 00000000000000000000270F")
        End Try
    End Sub

    <Fact>
    Public Sub TheReaderSettingsChooseModeSearchAndSessionWithFallbacks()
        With App.Configuration
            .RFID_ReaderMode = "MaxMiller" : .RFID_SearchMode = "Dual_Target" : .RFID_Session = "Session2"
            ' A positive sensitivity of 60 reaches the antenna as -60, while the transmit power of
            ' 25 passes through unchanged.
            .Ant1TxPower_dBm = 25 : .Ant1RxSens_dBm = 60
            Try
                Open(waitRunning:=False)
                Assert.Equal("MaxMiller, Dual_Target, Session2", StationReader().GetRFIDConfig().ToString())
                Dim antenna As LLRPControl_New.AntennaControl = StationReader().GetAntennaConfig(1)
                Assert.True(antenna.Enabled)
                Assert.Equal(25.0, antenna.TxPower_dBm)
                Assert.Equal(-60, antenna.RxSensitivity_dBm)

                ' Unknown or empty names fall back: Fast gives AutoSet, an empty search mode gives
                ' Single_Target, and Session9 gives Session1.
                .RFID_ReaderMode = "Fast" : .RFID_SearchMode = "" : .RFID_Session = "Session9"
                Station.Close()
                Open(waitRunning:=False)
                Assert.Equal("AutoSet, Single_Target, Session1", StationReader().GetRFIDConfig().ToString())
            Finally
                ' App.Configuration is shared by every test in the collection, so the changed
                ' values are put back even when an assertion fails.
                .RFID_ReaderMode = "AutoSet" : .RFID_SearchMode = "Dual_Target" : .RFID_Session = "Session1"
                .Ant1TxPower_dBm = 22 : .Ant1RxSens_dBm = -70
            End Try
        End With
    End Sub
End Class
