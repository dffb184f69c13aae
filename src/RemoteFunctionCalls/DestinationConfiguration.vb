Namespace RemoteFunctionCalls

''' <summary>
''' The SAP destinations this program knows, kept in memory and handed to the RfcDestinationManager.
''' </summary>
Public Class InMemoryDestinationConfiguration
    Implements IDestinationConfiguration

    Public availableDestinations As New Dictionary(Of String, RfcConfigParameters)

    Public Function GetParameters(destinationName As String) As RfcConfigParameters Implements IDestinationConfiguration.GetParameters
        Dim foundDestination As RfcConfigParameters = Nothing
        availableDestinations.TryGetValue(destinationName, foundDestination)
        Return foundDestination
    End Function
End Class

Public Class DestinationConfiguration
    Public Shared inMemoryDestinationConfiguration As New InMemoryDestinationConfiguration

    ''' <summary>
    ''' Adds the load-balanced destination NCO_LB_TESTS, whose message server is the settings'
    ''' HostServerIPAdrs and HostServerPort.
    ''' </summary>
    Public Shared Sub AddDestination()
        Dim parms As New RfcConfigParameters
        parms(RfcConfigParameters.Name) = "NCO_LB_TESTS"
        parms(RfcConfigParameters.MessageServerHost) = App.Configuration.HostServerIPAdrs
        parms(RfcConfigParameters.MessageServerService) = App.Configuration.HostServerPort.ToString
        inMemoryDestinationConfiguration.availableDestinations(parms(RfcConfigParameters.Name)) = parms
    End Sub
End Class

End Namespace
