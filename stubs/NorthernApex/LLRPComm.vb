' Replacement of the maker's LLRP client: only the members the program calls. One TCP connection to the
' reader at port 5084; calls wait for the answer with their message id while a receive thread raises the
' reports and events.
Namespace NorthernApex.RFID.EPCglobal.LLRP
    Public Class LLRPComm
        Public Event OnRoAccessReportReceived(sender As LLRPComm, Report As RO_ACCESS_REPORT)
        Public Event OnReaderEventNotification(sender As LLRPComm, Data As ReaderEventNotificationData)
        Public Event OnKeepAlive(sender As LLRPComm)

        Private Const PORT As Integer = 5084
        Private Const TIMEOUT_MS As Integer = 5000
        Private mClient As TcpClient
        Private mStream As NetworkStream
        Private mConnected As Boolean
        Private ReadOnly mAttempted As New System.Threading.ManualResetEvent(False)
        Private ReadOnly mReplied As New System.Threading.ManualResetEvent(False)
        Private mLastId, mWaitId As UInteger
        Private mReply As Message

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        ' Connected once the reader reports a successful connection attempt.
        Public Sub ConnectAndWait(Address As String)
            Disconnect()
            mAttempted.Reset()
            Try
                mClient = New TcpClient(Address, PORT)
                mStream = mClient.GetStream()
                Dim Receiver As New System.Threading.Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
                Receiver.Start(mStream)
                mAttempted.WaitOne(TIMEOUT_MS)
            Catch ex As SocketException
            End Try
            If Not mConnected Then Disconnect()
        End Sub

        Public Sub Disconnect()
            mConnected = False
            If mClient IsNot Nothing Then mClient.Close()
            mClient = Nothing
            mStream = Nothing
        End Sub

        Private Sub ReceiveLoop(Stream As Object)
            Try
                Do
                    Dim M As Message = LLRPCodec.Receive(Stream)
                    If TypeOf M Is RO_ACCESS_REPORT Then
                        RaiseEvent OnRoAccessReportReceived(Me, M)
                    ElseIf TypeOf M Is READER_EVENT_NOTIFICATION Then
                        Dim D As ReaderEventNotificationData = DirectCast(M, READER_EVENT_NOTIFICATION).ReaderEventNotificationData
                        If D.SubParameters.OfType(Of ConnectionAttemptEvent)().Any(Function(E) E.Status = ConnectionAttemptStatusType.Success) Then
                            mConnected = True
                            mAttempted.Set()
                        End If
                        RaiseEvent OnReaderEventNotification(Me, D)
                    ElseIf TypeOf M Is KEEPALIVE Then
                        RaiseEvent OnKeepAlive(Me)
                    ElseIf M.MessageID = mWaitId Then
                        mReply = M
                        mReplied.Set()
                    End If
                Loop
            Catch ex As Exception
            End Try
            If Stream Is mStream Then
                mConnected = False
                mReplied.Set()
            End If
        End Sub

        Private Function Post(M As Message) As Boolean
            Try
                LLRPCodec.Send(mStream, M)
                Return mConnected
            Catch ex As Exception
                mConnected = False
                Return False
            End Try
        End Function

        ' The reader's answer, Nothing when it gave none in time or the connection is lost.
        Private Function Ask(M As Message) As Message
            SyncLock mReplied
                mReplied.Reset()
                mReply = Nothing
                mLastId += 1UI
                M.MessageID = mLastId
                mWaitId = mLastId
                If mConnected AndAlso Post(M) Then mReplied.WaitOne(TIMEOUT_MS)
                Return mReply
            End SyncLock
        End Function

        Private Function Ok(Response As Message) As Boolean
            Dim R As ResponseMessage = TryCast(Response, ResponseMessage)
            Return R IsNot Nothing AndAlso R.LLRPStatus.StatusCode = StatusCode.M_Success
        End Function

        Public Function GetSupportedVersion(ByRef CurrentVersion As UShort, ByRef SupportedVersion As UShort) As Boolean
            Dim R As GET_SUPPORTED_VERSION_RESPONSE = TryCast(Ask(New GET_SUPPORTED_VERSION), GET_SUPPORTED_VERSION_RESPONSE)
            If Not Ok(R) Then Return False
            CurrentVersion = R.CurrentVersion
            SupportedVersion = R.SupportedVersion
            Return True
        End Function

        Public Function ResetToFactoryDefaults() As Boolean
            Return Ok(Ask(New SET_READER_CONFIG(0, True)))
        End Function

        Public Function AddROSpec(Spec As ROSpec) As Boolean
            Return Ok(Ask(New ADD_ROSPEC With {.ROSpec = Spec}))
        End Function

        ' ROSpecID 0 deletes every ROSpec.
        Public Function DeleteROSpec(ROSpecID As UInteger) As Boolean
            Return Ok(Ask(New DELETE_ROSPEC With {.ROSpecID = ROSpecID}))
        End Function

        Public Function EnableROSpec(ROSpecID As UInteger) As Boolean
            Return Ok(Ask(New ENABLE_ROSPEC With {.ROSpecID = ROSpecID}))
        End Function

        Public Function DisableROSpec(ROSpecID As UInteger) As Boolean
            Return Ok(Ask(New DISABLE_ROSPEC With {.ROSpecID = ROSpecID}))
        End Function

        Public Function StartROSpec(ROSpecID As UInteger) As Boolean
            Return Ok(Ask(New START_ROSPEC With {.ROSpecID = ROSpecID}))
        End Function

        Public Function AddAccessSpec(Spec As AccessSpec) As Boolean
            Return Ok(Ask(New ADD_ACCESSSPEC With {.AccessSpec = Spec}))
        End Function

        Public Function EnableAccessSpec(AccessSpecID As UInteger) As Boolean
            Return Ok(Ask(New ENABLE_ACCESSSPEC With {.AccessSpecID = AccessSpecID}))
        End Function

        ' AccessSpecID 0 deletes every AccessSpec.
        Public Function DeleteAccessSpec(AccessSpecID As UInteger) As Boolean
            Return Ok(Ask(New DELETE_ACCESSSPEC With {.AccessSpecID = AccessSpecID}))
        End Function

        Public Function GetReaderCapabilities(RequestedData As GetReaderCapabilitiesRequestedData, ByRef Params As List(Of Parameter)) As Boolean
            Dim R As Message = Ask(New GET_READER_CAPABILITIES With {.RequestedData = RequestedData})
            If Ok(R) Then Params = R.SubParameters
            Return Ok(R)
        End Function

        Public Function GetReaderConfig(RequestedData As GetReaderConfigRequestedData, ByRef Params As List(Of Parameter), AntennaID As UShort, GPIPortNum As UShort, GPOPortNum As UShort) As Boolean
            Dim R As Message = Ask(New GET_READER_CONFIG With {.RequestedData = RequestedData, .AntennaID = AntennaID, .GPIPortNum = GPIPortNum, .GPOPortNum = GPOPortNum})
            If Ok(R) Then Params = R.SubParameters
            Return Ok(R)
        End Function

        ' The reader gives no answer to this one.
        Public Function EnableEventsAndReports() As Boolean
            Return Post(New ENABLE_EVENTS_AND_REPORTS)
        End Function

        ' An ERROR_MESSAGE answer comes back as ErrorMsg with Response Nothing.
        Public Sub SendMessage(Msg As Message, ByRef Response As Message, ByRef ErrorMsg As ERROR_MESSAGE)
            Response = Ask(Msg)
            ErrorMsg = TryCast(Response, ERROR_MESSAGE)
            If ErrorMsg IsNot Nothing Then Response = Nothing
        End Sub

        Public Sub SendMessage(Msg As Message, ByRef Response As Message)
            SendMessage(Msg, Response, Nothing)
        End Sub
    End Class
End Namespace
