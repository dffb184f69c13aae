' Replacement of SAP's .NET connector: only the members the program calls. Calls go over TCP to the SAP system at the destination's message server host and port.
Namespace SAP.Middleware.Connector

Public Interface IDestinationConfiguration
    Function GetParameters(destinationName As String) As RfcConfigParameters
End Interface

Public Class RfcConfigParameters
    Inherits Dictionary(Of String, String)
    Public Const Name = "NAME", MessageServerHost = "MSHOST", MessageServerService = "MSSERV"
End Class

Public Class RfcDestinationManager
    Private Shared configuration As IDestinationConfiguration

    Public Shared Sub RegisterDestinationConfiguration(config As IDestinationConfiguration)
        configuration = config
    End Sub

    Public Shared Function GetDestination(name As String) As RfcDestination
        Dim parms = configuration?.GetParameters(name)
        If parms Is Nothing Then Throw New ArgumentException("Destination " & name & " is not configured.")
        Return New RfcDestination(parms)
    End Function
End Class

Public Class RfcDestination
    Private ReadOnly host As String, port As Integer

    Friend Sub New(parms As RfcConfigParameters)
        host = parms(RfcConfigParameters.MessageServerHost)
        ' MSSERV is read here as a plain port number, so a service name throws in CInt; SAP's
        ' connector also accepts a service name for it.
        port = CInt(parms(RfcConfigParameters.MessageServerService))
        Repository = New RfcRepository(Me)
    End Sub

    Public ReadOnly Property Repository As RfcRepository

    Public Sub Ping()
        Ask({"PING"})
    End Sub

    Friend Function Ask(fields As IEnumerable(Of String)) As String()
        ' The send timeout also bounds the connect here (Linux).
        Using client As New TcpClient With {.ReceiveTimeout = 3000, .SendTimeout = 3000}
            ' A failed connect or an ERR reply surfaces here as a SocketException,
            ' TimeoutException or plain Exception, not as the RfcCommunicationException or ABAP
            ' exception types that SAP's connector throws.
            Try
                client.Connect(host, port)
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.WouldBlock
                Throw New TimeoutException(String.Format("No SAP system answers at {0}:{1}.", host, port))
            End Try
            RfcWire.Send(New StreamWriter(client.GetStream), fields)
            Dim reply = RfcWire.Receive(New StreamReader(client.GetStream))
            If reply(0) <> "OK" Then Throw New Exception(reply(1))
            Return reply.Skip(1).ToArray
        End Using
    End Function
End Class

''' <summary>
''' The wire: one line a request and one a reply, fields separated by tabs, each field URI-escaped.
''' </summary>
Public Class RfcWire
    Public Shared Sub Send(writer As TextWriter, fields As IEnumerable(Of String))
        writer.WriteLine(String.Join(vbTab, fields.Select(AddressOf Uri.EscapeDataString)))
        writer.Flush()
    End Sub

    Public Shared Function Receive(reader As TextReader) As String()
        Dim line = reader.ReadLine
        If line Is Nothing Then Throw New IOException("The connection was closed.")
        Return line.Split(ControlChars.Tab).Select(AddressOf Uri.UnescapeDataString).ToArray
    End Function
End Class

Public Class RfcRepository
    Private ReadOnly destination As RfcDestination

    Friend Sub New(destination As RfcDestination)
        Me.destination = destination
    End Sub

    Public Function CreateFunction(name As String) As IRfcFunction
        Return New RfcFunction(name, destination.Ask({"META", name}))
    End Function
End Class

Public Class RfcMetadata
    Public ReadOnly Property Name As String

    Friend Sub New(name As String)
        Me.Name = name
    End Sub
End Class

Public Interface IRfcParameter
    ReadOnly Property Metadata As RfcMetadata
    Function GetString() As String
End Interface

Public Interface IRfcFunction
    Inherits IEnumerable(Of IRfcParameter)
    ReadOnly Property Metadata As RfcMetadata
    Sub SetValue(name As String, value As Object)
    Sub Invoke(destination As RfcDestination)
End Interface

Friend Class RfcParameter
    Implements IRfcParameter
    Friend Value As String = ""

    Friend Sub New(name As String)
        Metadata = New RfcMetadata(name)
    End Sub

    Public ReadOnly Property Metadata As RfcMetadata Implements IRfcParameter.Metadata

    Public Function GetString() As String Implements IRfcParameter.GetString
        Return Value
    End Function
End Class

Friend Class RfcFunction
    Implements IRfcFunction
    Private ReadOnly parameters As List(Of RfcParameter)

    Friend Sub New(name As String, parameterNames As String())
        Metadata = New RfcMetadata(name)
        parameters = parameterNames.Select(Function(n) New RfcParameter(n)).ToList
    End Sub

    Public ReadOnly Property Metadata As RfcMetadata Implements IRfcFunction.Metadata

    Public Sub SetValue(name As String, value As Object) Implements IRfcFunction.SetValue
        Dim parameter = parameters.Find(Function(p) p.Metadata.Name = name)
        If parameter Is Nothing Then Throw New ArgumentException("Function " & Metadata.Name & " has no parameter " & name & ".")
        parameter.Value = Convert.ToString(value)
    End Sub

    ''' <summary>
    ''' Sends every parameter's value in order and takes back every value the system returns.
    ''' </summary>
    Public Sub Invoke(destination As RfcDestination) Implements IRfcFunction.Invoke
        ' Parameters have no direction or type in this stub: every value, inputs included, goes
        ' out as a string and is overwritten by the reply, whereas SAP's connector keeps import,
        ' export, changing and table parameters apart and converts values by field type.
        Dim values = destination.Ask({"CALL", Metadata.Name}.Concat(parameters.Select(Function(p) p.Value)))
        For i = 0 To parameters.Count - 1
            parameters(i).Value = values(i)
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of IRfcParameter) Implements IEnumerable(Of IRfcParameter).GetEnumerator
        Return parameters.Cast(Of IRfcParameter).GetEnumerator
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class RfcSystemAttributes
    Public Property Destination As String
    Public Property HostName As String
    Public Property User As String
    Public Property Client As String
    Public Property ISOLanguage As String
    Public Property Language As String
    Public Property KernelRelease As String
    Public Property CodePage As String
    Public Property PartnerCodePage As String
    Public Property PartnerHost As String
    Public Property PartnerRelease As String
    Public Property PartnerReleaseNumber As String
    Public Property PartnerType As String
    Public Property Release As String
    Public Property RfcRole As String
    Public Property SystemID As String
    Public Property SystemNumber As String
End Class

End Namespace
