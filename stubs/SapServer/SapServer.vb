' Stand-in for the SAP system: a plain TCP server on 127.0.0.1 serving the two functions the program calls on the orders in orders.txt (barcode and completion number a line).
Namespace SapServer

Module SapServer
    ReadOnly functions As New Dictionary(Of String, String()) From {
        {"TH_POINT_LIST", {"BARCODE_NUMBER", "FINISHED"}},
        {"ZRFC_PM_DATA_TRANSMISSION", {"IS_OPPN_DATA-RUECKMNR", "TYPE", "NUMBER", "MESSAGE"}}}
    ReadOnly orders As New Dictionary(Of String, String)
    ReadOnly confirmed As New HashSet(Of String)

    Sub Main(args As String())
        For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "orders.txt"))
            Dim fields = line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 2 Then orders(fields(0)) = fields(1)
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 14221))
        listener.Start()
        Console.WriteLine("SAP stand-in on {0}, {1} orders.", listener.LocalEndpoint, orders.Count)
        Do
            Dim client = listener.AcceptTcpClient
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Try
                Dim request = RfcWire.Receive(New StreamReader(client.GetStream))
                Dim reply As String()
                SyncLock orders
                    reply = Answer(request)
                End SyncLock
                RfcWire.Send(New StreamWriter(client.GetStream), reply)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' PING; META and a function name (reply: its parameter names); CALL, a function name and every
    ''' parameter's value in order (reply: every value). Replies start with OK, or ERR and a message.
    ''' </summary>
    Private Function Answer(request As String()) As String()
        Dim names As String() = Nothing
        If request(0) = "PING" Then Console.WriteLine("PING") : Return {"OK"}
        If Not functions.TryGetValue(request(1), names) Then
            Console.WriteLine("{0} {1}: unknown function", request(0), request(1))
            Return {"ERR", "Function module " & request(1) & " not found."}
        End If
        If request(0) = "META" Then Console.WriteLine("META " & request(1)) : Return {"OK"}.Concat(names).ToArray
        Dim values = request.Skip(2).ToArray
        If request(1) = "TH_POINT_LIST" Then
            Dim finished = ""
            values(1) = If(orders.TryGetValue(values(0), finished), finished, "")
        ElseIf values(0) = "" Then
            values = {values(0), "E", "001", "No completion number given."}
        ElseIf Not orders.ContainsValue(values(0)) Then
            values = {values(0), "E", "002", "Completion number " & values(0) & " does not exist."}
        ElseIf Not confirmed.Add(values(0)) Then
            values = {values(0), "E", "003", "Completion number " & values(0) & " is already confirmed."}
        Else
            values = {values(0), "S", "", "Completion number " & values(0) & " confirmed."}
        End If
        Console.WriteLine("CALL {0}: {1}", request(1), String.Join(", ", names.Zip(values, Function(n, v) n & "=" & v)))
        Return {"OK"}.Concat(values).ToArray
    End Function
End Module

End Namespace
