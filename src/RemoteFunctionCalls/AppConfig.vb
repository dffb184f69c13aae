' Holds the station's settings as properties on a Westwind AppConfiguration subclass, and App
' exposes one shared instance of it. These cover network addressing, the host server, the RFID
' reader, per-antenna radio levels, the G400 link and audio. The constructor fills the properties
' with defaults. App's shared constructor then calls Initialize, which reads the settings file
' through the provider from OnCreateDefaultProvider. That file sits in the common application-data
' folder given by AppDataPaths. If loading throws, the broken file is renamed aside and a fresh
' configuration is loaded once more.
Imports Westwind.Utilities
Imports NorthernApex.Logger
Imports Westwind.Utilities.Configuration
Imports System.IO
Imports AppDataHelpers

Namespace RemoteFunctionCalls
Public Class AppConfig
    Inherits AppConfiguration

    ''' <summary>
    ''' Used both in the settings file name and in the name given to renamed bad files, so changing
    ''' it changes where settings are looked for.
    ''' </summary>
    Friend Const ProgramName As String = "RemoteFunctionCalls"

    Const DEFAULT_VERBOSE_LOGGING_ENABLED As Boolean = False

    Const DEFAULT_STATION_IP_ADRS As String = "172.16.0.1"
    Const DEFAULT_STATION_CIDR As Byte = 24
    Const DEFAULT_STATION_GW As String = "172.16.0.10"

    Const DEFAULT_DNS1 As String = "172.16.0.10"
    Const DEFAULT_DNS2 As String = "0.0.0.0"
    Const DEFAULT_DNS_ALT As String = "203.0.113.176"

    Const DEFAULT_SERVER_PORT As Integer = 14221

    Const DEFAULT_TRANSFER_SCAN_TIMEOUT_SEC As Integer = 60000

    Const DEFAULT_RFID_READER_IP_ADRS As String = "172.16.0.02"

    Const DEFAULT_RFID_READER_MODE As String = "AutoSet"
    Const DEFAULT_RFID_SEARCH_MODE As String = "Dual_Target"
    Const DEFAULT_RFID_SESSION As String = "Session1"

    Const DEFAULT_ANT_TX_POWER As Double = 22
    Const DEFAULT_ANT_RX_SENS As Integer = -70

    Const DEFAULT_COM_PORT As String = "COM1"

    Const DEFAULT_USE_AUDIO As Boolean = False

    Const DEFAULT_G400_IP_ADRS As String = "172.16.0.3"
    Const DEFAULT_G400_IP_PORT As Integer = 14220

    Const DEFAULT_ANT_ENABLED As Boolean = True

#Region "Properties"
    Public Property VerboseLoggingEnabled As Boolean
    Public Property AssemblyVersionPublic As String

    'Station
    Public Property HostServerIPAdrs As String
    Public Property HostServerPort As Integer

    Public Property TransferScanTimeout_sec As Integer

    Public Property Impinj_Reader_Address As String
    Public Property RFID_ReaderMode As String
    Public Property RFID_SearchMode As String
    Public Property RFID_Session As String

    Public Property Ant1TxPower_dBm As Double
    Public Property Ant1RxSens_dBm As Integer
    Public Property Ant1Enabled As Boolean

    Public Property Ant2TxPower_dBm As Double
    Public Property Ant2RxSens_dBm As Integer
    Public Property Ant2Enabled As Boolean

    Public Property Ant3TxPower_dBm As Double
    Public Property Ant3RxSens_dBm As Integer
    Public Property Ant3Enabled As Boolean

    Public Property Ant4TxPower_dBm As Double
    Public Property Ant4RxSens_dBm As Integer
    Public Property Ant4Enabled As Boolean

    Public Property StationIPAdrs As String
    Public Property StationCIDR As Byte
    Public Property StationGateway As String

    Public Property UserG400 As Boolean
    Public Property G400IPAddress As String
    Public Property G400IPPort As Integer

    Public Property DNS_1 As String
    Public Property DNS_2 As String

    Public Property UseAudio As Boolean

#End Region
    Public Sub SetDefaults()
        ' **** Set default settings here *****

        VerboseLoggingEnabled = DEFAULT_VERBOSE_LOGGING_ENABLED
        'Station
        StationIPAdrs = DEFAULT_STATION_IP_ADRS
        StationCIDR = DEFAULT_STATION_CIDR
        StationGateway = DEFAULT_STATION_GW

        UserG400 = False
        G400IPAddress = DEFAULT_G400_IP_ADRS
        G400IPPort = DEFAULT_G400_IP_PORT

        DNS_1 = DEFAULT_DNS1

        DNS_2 = DEFAULT_DNS2

        HostServerIPAdrs = "192.168.0.102"
        HostServerPort = DEFAULT_SERVER_PORT

        TransferScanTimeout_sec = DEFAULT_TRANSFER_SCAN_TIMEOUT_SEC

        Impinj_Reader_Address = DEFAULT_RFID_READER_IP_ADRS

        RFID_ReaderMode = DEFAULT_RFID_READER_MODE
        RFID_SearchMode = DEFAULT_RFID_SEARCH_MODE
        RFID_Session = DEFAULT_RFID_SESSION

        UseAudio = DEFAULT_USE_AUDIO

        ' All four antennas start with the same transmit power, receive sensitivity and enabled
        ' state.
        Ant1TxPower_dBm = DEFAULT_ANT_TX_POWER
        Ant1RxSens_dBm = DEFAULT_ANT_RX_SENS
        Ant1Enabled = DEFAULT_ANT_ENABLED

        Ant2TxPower_dBm = DEFAULT_ANT_TX_POWER
        Ant2RxSens_dBm = DEFAULT_ANT_RX_SENS
        Ant2Enabled = DEFAULT_ANT_ENABLED

        Ant3TxPower_dBm = DEFAULT_ANT_TX_POWER
        Ant3RxSens_dBm = DEFAULT_ANT_RX_SENS
        Ant3Enabled = DEFAULT_ANT_ENABLED

        Ant4TxPower_dBm = DEFAULT_ANT_TX_POWER
        Ant4RxSens_dBm = DEFAULT_ANT_RX_SENS
        Ant4Enabled = DEFAULT_ANT_ENABLED
    End Sub

    Public Sub New()
        ' Defaults are set before any file is read, so a setting that the file does not supply
        ' keeps its default value.
        SetDefaults()
    End Sub


    Protected Overrides Function OnCreateDefaultProvider(
                                                         sectionName As String,
                                                         configData As Object) As IConfigurationProvider
        'Make sure the folder exists.
        If Not Directory.Exists(AppDataPaths.CommonAppDataPath()) Then Directory.CreateDirectory(AppDataPaths.CommonAppDataPath())

        Dim provider As New ConfigurationFileConfigurationProvider(Of AppConfig)()
        provider.ConfigurationSection = sectionName
        provider.ConfigurationFile = Path.Combine(AppDataPaths.CommonAppDataPath(), ProgramName + ".settings.config")
        provider.EncryptionKey = ProgramName & "Secret"
        ' An empty list means no property is named for encryption, so the key above is not applied
        ' to any stored value.
        provider.PropertiesToEncrypt = ""

        Return provider
    End Function
End Class

Public Class App
    Shared _configuration As AppConfig

    Public Shared Property Configuration As AppConfig
        Get
            Return _configuration
        End Get
        Set
            _configuration = Value
        End Set
    End Property

    Public Shared ReadOnly Property CommonAppDataPath As String
        Get
            Return AppDataPaths.CommonAppDataPath()
        End Get
    End Property

    ''' <summary>
    ''' Runs once, on first use of any shared member of App, so Configuration is already loaded when
    ''' callers first read it.
    ''' </summary>
    Shared Sub New()
        Dim configFile As String
        Configuration = New AppConfig
        Try
            Configuration.Initialize(Nothing)
        Catch ex As Exception
            ' The provider holds the path of the file that failed to load, and it is read here so
            ' that exact file is renamed.
            configFile = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
            ' The new name keeps the folder and adds a 14-digit yyyyMMddHHmmss stamp, so failures
            ' in different seconds each leave their own copy and the retry no longer reads the
            ' broken file.
            Dim newBadFileName As String = Path.Combine(Path.GetDirectoryName(configFile),
                                                        String.Format("{0}-bad-{1}.config",
                                                                      AppConfig.ProgramName,
                                                                      Now.ToString("yyyyMMddHHmmss")))

            File.Move(configFile, newBadFileName)

            Configuration = New AppConfig   'Try One more time with a new config file
            ' This second Initialize is outside the Try, so an exception here leaves the shared
            ' constructor and surfaces as a TypeInitializationException on use of App.
            Configuration.Initialize(Nothing)
            ' Logged only after the retry returns, and it records the original exception that
            ' caused the rename.
            AppLogger.LogMsgUncond(LogLevel.Error, "Exception init configuration file: {0}", ex)
        End Try
    End Sub
End Class

End Namespace
