' Stand-in for the Impinj RFID reader: a plain console program on 127.0.0.1:5084 that answers LLRPComm
' over the LLRP replacement's wire, so the program can run here. Its field of tags is edited on the
' console; while a ROSpec is active it reports the tags on that ROSpec's antennas once a second and
' carries out the enabled AccessSpecs' writes on matching tags.
Module Reader
    Private Class Tag
        Public Bank As List(Of UShort)
        Public TID As UShort()
        Public Antenna As UShort

        ' Bank is the EPC memory bank: stored CRC, PC, EPC words; the PC's top 5 bits give the EPC length.
        Public Function EPC() As UShort()
            Return Bank.Skip(2).Take(Bank(1) >> 11).ToArray()
        End Function
    End Class

    Private Const HELP As String = "Commands: add <epc hex> [tid hex] [antenna 1-4], remove <epc hex>, list, quit"
    Private Const ANTENNAS As UShort = 4
    Private ReadOnly Field As New List(Of Tag)
    Private ReadOnly ROSpecs As New Dictionary(Of UInteger, ROSpec)
    Private ReadOnly AccessSpecs As New Dictionary(Of UInteger, AccessSpec)
    Private ReadOnly Rnd As New Random()
    Private Stream As NetworkStream
    Private TagCount As Integer

    Sub Main()
        ParameterFactory.Register()
        MessageFactory.Register()
        Dim Listener As New TcpListener(IPAddress.Loopback, 5084)
        Listener.Start()
        Call New Thread(Sub() Serve(Listener)) With {.IsBackground = True}.Start()
        Call New Thread(AddressOf Inventory) With {.IsBackground = True}.Start()
        Console.WriteLine("Stand-in RFID reader on 127.0.0.1:5084. " & HELP)
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            Dim A As String() = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If A.Length = 0 Then Continue Do
            Try
                SyncLock Field
                    Select Case A(0).ToLower()
                        Case "add"
                            Dim EPC As UShort() = Words(A(1))
                            Field.RemoveAll(Function(T) Hex(T.EPC()) = Hex(EPC))
                            TagCount += 1
                            ' Word 0, the stored CRC, starts at 0 and is never recomputed here,
                            ' whereas a Gen2 tag holds a CRC over its PC and EPC; a select mask
                            ' over the first 16 bits of the EPC bank therefore compares against 0.
                            Field.Add(New Tag With {.Bank = {0US, CUShort(EPC.Length << 11)}.Concat(EPC).ToList(),
                                .TID = Words(If(A.Length > 2, A(2), "E28011602000" & TagCount.ToString("X12"))),
                                .Antenna = If(A.Length > 3, UShort.Parse(A(3)), 1US)})
                        Case "remove"
                            Console.WriteLine("{0} removed", Field.RemoveAll(Function(T) Hex(T.EPC()) = Hex(Words(A(1)))))
                        Case "list"
                        Case "quit"
                            Notify(New ConnectionCloseEvent)
                            Return
                        Case Else
                            Console.WriteLine(HELP)
                    End Select
                    For Each T In Field
                        Console.WriteLine("EPC {0} PC {1:X4} TID {2} antenna {3}", Hex(T.EPC()), T.Bank(1), Hex(T.TID), T.Antenna)
                    Next
                End SyncLock
            Catch ex As Exception
                Console.WriteLine(ex.Message & " - " & HELP)
            End Try
        Loop
    End Sub

    Private Function Words(HexText As String) As UShort()
        If HexText.Length Mod 4 <> 0 Then Throw New FormatException("hex needs 4 digits a word")
        Return Enumerable.Range(0, HexText.Length \ 4).Select(Function(I) Convert.ToUInt16(HexText.Substring(I * 4, 4), 16)).ToArray()
    End Function

    Private Function Hex(Values As UShort()) As String
        Return String.Concat(Values.Select(Function(V) V.ToString("X4")))
    End Function

    ' One client at a time, as LLRP has it.
    Private Sub Serve(Listener As TcpListener)
        Do
            ' A second client's TCP connection waits in the listener's queue and gets no event
            ' until the first client leaves, whereas an LLRP reader answers it at once with a
            ' failed ConnectionAttemptEvent.
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Stream = Client.GetStream()
                Console.WriteLine("Client connected")
                Notify(New ConnectionAttemptEvent With {.Status = ConnectionAttemptStatusType.Success})
                Try
                    Do
                        Answer(LLRPCodec.Receive(Stream))
                    Loop
                Catch ex As Exception
                End Try
                Stream = Nothing
                Console.WriteLine("Client disconnected")
            End Using
        Loop
    End Sub

    Private Sub Send(M As Message)
        Dim S As NetworkStream = Stream
        Try
            If S IsNot Nothing Then LLRPCodec.Send(S, M)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Notify(Ev As Parameter)
        Dim D As New ReaderEventNotificationData
        D.SubParameters.Add(Ev)
        Send(New READER_EVENT_NOTIFICATION With {.ReaderEventNotificationData = D})
    End Sub

    ' Parameters of type T anywhere below P.
    Private Function Find(Of T)(P As Parameter) As IEnumerable(Of T)
        Return P.SubParameters.OfType(Of T)().Concat(P.SubParameters.SelectMany(Function(S) Find(Of T)(S)))
    End Function

    ' The keys of D that Id names, 0 naming all.
    Private Function Pick(Of T)(D As Dictionary(Of UInteger, T), Id As UInteger) As List(Of UInteger)
        Return D.Keys.Where(Function(K) Id = 0 OrElse K = Id).ToList()
    End Function

    Private Sub Answer(M As Message)
        Dim Name As String = M.GetType().Name, O As Object = M, Id As UInteger = 0
        Dim R As Object = Nothing, Status As StatusCode = StatusCode.M_Success, Ids As List(Of UInteger) = Nothing
        Dim RType As Type = M.GetType().Assembly.GetType(M.GetType().FullName & "_RESPONSE")
        If RType IsNot Nothing Then R = Activator.CreateInstance(RType)
        SyncLock Field
            Select Case Name
                Case "GET_SUPPORTED_VERSION"
                    R.CurrentVersion = 2US
                    R.SupportedVersion = 2US
                Case "SET_READER_CONFIG"
                    If O.ResetToFactoryDefault Then
                        ROSpecs.Clear()
                        AccessSpecs.Clear()
                    End If
                Case "GET_READER_CAPABILITIES"
                    R.SubParameters.AddRange(Capabilities())
                Case "GET_READER_CONFIG"
                    ' Only All or Identification gets an answer, and then only the Identification
                    ' with its fixed MAC; AntennaID and the port numbers are ignored, whereas an
                    ' LLRP reader returns every parameter the request selects.
                    If O.RequestedData <= GetReaderConfigRequestedData.Identification Then
                        R.SubParameters.Add(New Identification With {.IDType = IdentificationType.MAC, .ReaderID = New List(Of Byte) From {&H0, &H16, &H25, &H12, &H34, &H56}})
                    End If
                Case "ADD_ROSPEC"
                    Id = O.ROSpec.ROSpecID
                    If ROSpecs.ContainsKey(Id) Then Status = StatusCode.A_Invalid Else ROSpecs(Id) = O.ROSpec
                Case "DELETE_ROSPEC", "ENABLE_ROSPEC", "DISABLE_ROSPEC", "START_ROSPEC"
                    Id = O.ROSpecID
                    Ids = Pick(ROSpecs, Id)
                    For Each I In Ids
                        Dim Spec As ROSpec = ROSpecs(I)
                        Select Case Name
                            Case "DELETE_ROSPEC"
                                ROSpecs.Remove(I)
                            Case "ENABLE_ROSPEC"
                                Dim Start As ROBoundarySpec = Spec.SubParameters.OfType(Of ROBoundarySpec)().FirstOrDefault()
                                Dim Immediate As Boolean = Start IsNot Nothing AndAlso Start.ROSpecStartTrigger.ROSpecStartTriggerType = ROSpecStartTriggerType.Immediate
                                Spec.CurrentState = If(Immediate, ROSpecState.Active, ROSpecState.Inactive)
                            Case "DISABLE_ROSPEC"
                                Spec.CurrentState = ROSpecState.Disabled
                            Case Else
                                If Spec.CurrentState = ROSpecState.Disabled Then Status = StatusCode.A_Invalid Else Spec.CurrentState = ROSpecState.Active
                        End Select
                    Next
                Case "ADD_ACCESSSPEC"
                    Id = O.AccessSpec.AccessSpecID
                    If AccessSpecs.ContainsKey(Id) Then Status = StatusCode.A_Invalid Else AccessSpecs(Id) = O.AccessSpec
                Case "DELETE_ACCESSSPEC", "ENABLE_ACCESSSPEC"
                    Id = O.AccessSpecID
                    Ids = Pick(AccessSpecs, Id)
                    For Each I In Ids
                        If Name = "DELETE_ACCESSSPEC" Then AccessSpecs.Remove(I) Else AccessSpecs(I).CurrentState = AccessSpecState.Active
                    Next
                Case "IMPINJ_ENABLE_EXTENSIONS", "ENABLE_EVENTS_AND_REPORTS"
                Case Else
                    ' LLRP messages not listed here, such as DISABLE_ACCESSSPEC or GET_ROSPECS,
                    ' get an ERROR_MESSAGE with M_UnsupportedMessage, whereas an LLRP reader
                    ' answers them with their own response.
                    R = New ERROR_MESSAGE
                    Status = StatusCode.M_UnsupportedMessage
            End Select
        End SyncLock
        If Ids IsNot Nothing AndAlso Ids.Count = 0 AndAlso Id <> 0 Then Status = StatusCode.A_Invalid
        Console.WriteLine("Asked {0}{1}: {2}", Name, If(Id = 0, "", " " & Id), Status)
        If R Is Nothing Then Return
        R.MessageID = M.MessageID
        R.LLRPStatus = New LLRPStatus With {.StatusCode = Status, .ErrorDescription = If(Status = StatusCode.M_Success, "", Name & " refused")}
        Send(R)
    End Sub

    Private Function Capabilities() As List(Of Parameter)
        Dim General As New GeneralDeviceCapabilities With {.DeviceManufacturerName = 161, .ModelName = 2001002, .ReaderFirmwareVersion = "5.12.0.240", .MaxNumberOfAntennaSupported = ANTENNAS}
        For I As Integer = 0 To 50
            General.SubParameters.Add(New ReceiveSensitivityTableEntry With {.Index = I + 1, .ReceiveSensitivityValue = -80 + I})
        Next
        Dim Band As New UHFBandCapabilities
        For I As Integer = 0 To 90
            Band.SubParameters.Add(New TransmitPowerLevelTableEntry With {.Index = I + 1, .TransmitPowerValue = 1000 + 25 * I})
        Next
        Dim Regulatory As New RegulatoryCapabilities
        Regulatory.SubParameters.Add(Band)
        Return New List(Of Parameter) From {General, Regulatory, New ImpinjDetailedVersion With {.SerialNumber = "37017090123"}}
    End Function

    ' One inventory round a second: a report for each active ROSpec.
    Private Sub Inventory()
        Do
            ' Every active ROSpec is reported once a second whatever its ROReportSpec trigger or
            ' AISpec stop trigger say, whereas an LLRP reader reports and stops as those
            ' parameters set.
            Thread.Sleep(1000)
            Dim Reports As New List(Of RO_ACCESS_REPORT)
            SyncLock Field
                For Each Spec In ROSpecs.Values.Where(Function(S) S.CurrentState = ROSpecState.Active)
                    Dim Ants As List(Of UShort) = Find(Of AISpec)(Spec).SelectMany(Function(A) A.AntennaIDs).ToList()
                    Dim Report As New RO_ACCESS_REPORT
                    For Each T In Field.Where(Function(X) Ants.Contains(0) OrElse Ants.Contains(X.Antenna))
                        Report.TagReportData.Add(Observe(Spec, T))
                    Next
                    Reports.Add(Report)
                Next
            End SyncLock
            For Each Report In Reports
                Send(Report)
            Next
        Loop
    End Sub

    ' The tag's report as the ROSpec's content selectors ask, after the enabled AccessSpecs that target it ran.
    Private Function Observe(Spec As ROSpec, T As Tag) As TagReportData
        Dim D As New TagReportData, Sel As TagReportContentSelector = Find(Of TagReportContentSelector)(Spec).First()
        Dim EPC As UShort() = T.EPC()
        If Sel.EnableAntennaID Then D.SubParameters.Add(New AntennaID With {.AntennaID = T.Antenna})
        ' The RSSI is drawn at random from -65 to -46 rather than measured.
        If Sel.EnablePeakRSSI Then D.SubParameters.Add(New PeakRSSI With {.PeakRSSI = Rnd.Next(-65, -45)})
        If Find(Of C1G2EPCMemorySelector)(Sel).Any(Function(S) S.EnablePCBits) Then D.SubParameters.Add(New C1G2PC With {.PCBits = T.Bank(1)})
        D.SubParameters.Add(If(EPC.Length = 6, New EPC96 With {.EPCAsWords = EPC}, New EPCData With {.EPCAsWords = EPC}))
        If Find(Of ImpinjEnableSerializedTID)(Spec).Any(Function(S) S.SerializedTIDMode = ImpinjSerializedTIDMode.Enabled) Then
            D.SubParameters.Add(New ImpinjSerializedTID With {.TID = T.TID.ToList()})
        End If
        For Each A In AccessSpecs.Values.ToList()
            If A.CurrentState = AccessSpecState.Active AndAlso (A.ROSpecID = 0 OrElse A.ROSpecID = Spec.ROSpecID) AndAlso
               (A.AntennaID = 0 OrElse A.AntennaID = T.Antenna) AndAlso Find(Of C1G2TargetTag)(A).All(Function(G) Matches(G, T)) Then
                For Each W In Find(Of C1G2Write)(A)
                    D.SubParameters.Add(Write(W, T))
                Next
                If Sel.EnableAccessSpecID Then D.SubParameters.Add(New AccessSpecID With {.AccessSpecID = A.AccessSpecID})
                Dim StopTrigger As AccessSpecStopTrigger = A.SubParameters.OfType(Of AccessSpecStopTrigger)().FirstOrDefault()
                If StopTrigger IsNot Nothing AndAlso StopTrigger.AccessSpecStopTrigger = AccessSpecStopTriggerType.Execution_Count Then
                    StopTrigger.OperationCountValue -= 1US
                    If StopTrigger.OperationCountValue = 0 Then AccessSpecs.Remove(A.AccessSpecID)
                End If
            End If
        Next
        Return D
    End Function

    Private Function Bit(Bytes As Byte(), I As Integer) As Integer
        Return (Bytes(I \ 8) >> (7 - I Mod 8)) And 1
    End Function

    ' The reserved and user banks are empty here.
    Private Function Matches(G As C1G2TargetTag, T As Tag) As Boolean
        Dim Memory As New ByteWriter()
        If G.MB = C1G2MemoryBank.EPC Then Memory.Write(T.Bank.ToArray())
        If G.MB = C1G2MemoryBank.TID Then Memory.Write(T.TID)
        Dim M As Byte() = Memory.Data, Same As Boolean = True
        For I As Integer = 0 To G.MaskBitCount - 1
            Dim B As Integer = G.Pointer + I
            If Bit(G.TagMask, I) = 1 AndAlso (B >= M.Length * 8 OrElse Bit(M, B) <> Bit(G.TagData, I)) Then Same = False
        Next
        Return Same = G.Match
    End Function

    ' Only the EPC bank is writable here.
    Private Function Write(W As C1G2Write, T As Tag) As C1G2WriteOpSpecResult
        If W.MB <> C1G2MemoryBank.EPC Then Return New C1G2WriteOpSpecResult With {.Result = C1G2WriteResultType.Nonspecific_Tag_Error, .OpSpecID = W.OpSpecID}
        For I As Integer = 0 To W.WriteData.Count - 1
            ' A write past the bank's end lengthens the bank here, where a real tag's fixed memory
            ' would report an overrun.
            If W.WordPointer + I < T.Bank.Count Then T.Bank(W.WordPointer + I) = W.WriteData(I) Else T.Bank.Add(W.WriteData(I))
        Next
        Console.WriteLine("Wrote {0} words: EPC {1} PC {2:X4}", W.WriteData.Count, Hex(T.EPC()), T.Bank(1))
        Return New C1G2WriteOpSpecResult With {.Result = C1G2WriteResultType.Success, .OpSpecID = W.OpSpecID, .NumWordsWritten = W.WriteData.Count}
    End Function
End Module
