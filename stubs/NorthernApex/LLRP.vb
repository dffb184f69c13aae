' Replacement of the maker's LLRP library: the messages, parameters and enums the program builds, reads or
' compares, and the codec of the wire between LLRPComm and the reader stand-in (not LLRP's bit layout).
Namespace NorthernApex.RFID.EPCglobal.LLRP
    ' A parameter's Type is the member named like its class; custom ones have Type CustomParameter and
    ' their member as ParameterSubtype.
    Public Enum ParameterType
        ''' <summary>
        ''' Codes are positions in this list, CustomParameter 0 and LLRPStatus 1, unlike LLRP's
        ''' parameter type numbers (1023 for a custom parameter, 287 for LLRPStatus), so the wire
        ''' only matches a peer built on this same enum.
        ''' </summary>
        CustomParameter
        LLRPStatus
        Identification
        GeneralDeviceCapabilities
        ReceiveSensitivityTableEntry
        RegulatoryCapabilities
        UHFBandCapabilities
        TransmitPowerLevelTableEntry
        ReaderEventNotificationSpec
        EventNotificationState
        AntennaConfiguration
        RFReceiver
        RFTransmitter
        C1G2InventoryCommand
        C1G2RFControl
        C1G2SingulationControl
        GPIPortCurrentState
        GPOWriteData
        ROSpec
        ROBoundarySpec
        ROSpecStartTrigger
        ROSpecStopTrigger
        AISpec
        AISpecStopTrigger
        InventoryParameterSpec
        ROReportSpec
        TagReportContentSelector
        C1G2EPCMemorySelector
        AccessSpec
        AccessSpecStopTrigger
        AccessCommand
        C1G2TagSpec
        C1G2TargetTag
        C1G2Write
        AccessReportSpec
        TagReportData
        AntennaID
        PeakRSSI
        C1G2PC
        EPC96
        EPCData
        AccessSpecID
        C1G2WriteOpSpecResult
        ReaderEventNotificationData
        ROSpecEvent
        AISpecEvent
        AntennaEvent
        ConnectionAttemptEvent
        ConnectionCloseEvent
        ImpinjInventorySearchMode
        ImpinjAdvancedGPOConfiguration
        ImpinjTagReportContentSelector
        ImpinjEnableSerializedTID
        ImpinjSerializedTID
        ImpinjDetailedVersion
    End Enum

    ''' <summary>
    ''' Message codes run from 1000 with CUSTOM_MESSAGE at 1029, while LLRP's ten-bit message types
    ''' put GET_SUPPORTED_VERSION at 46 and CUSTOM_MESSAGE at 1023.
    ''' </summary>
    Friend Enum MessageType
        GET_SUPPORTED_VERSION = 1000
        GET_SUPPORTED_VERSION_RESPONSE
        SET_READER_CONFIG
        SET_READER_CONFIG_RESPONSE
        GET_READER_CONFIG
        GET_READER_CONFIG_RESPONSE
        GET_READER_CAPABILITIES
        GET_READER_CAPABILITIES_RESPONSE
        ADD_ROSPEC
        ADD_ROSPEC_RESPONSE
        DELETE_ROSPEC
        DELETE_ROSPEC_RESPONSE
        ENABLE_ROSPEC
        ENABLE_ROSPEC_RESPONSE
        DISABLE_ROSPEC
        DISABLE_ROSPEC_RESPONSE
        START_ROSPEC
        START_ROSPEC_RESPONSE
        ADD_ACCESSSPEC
        ADD_ACCESSSPEC_RESPONSE
        DELETE_ACCESSSPEC
        DELETE_ACCESSSPEC_RESPONSE
        ENABLE_ACCESSSPEC
        ENABLE_ACCESSSPEC_RESPONSE
        ENABLE_EVENTS_AND_REPORTS
        RO_ACCESS_REPORT
        READER_EVENT_NOTIFICATION
        KEEPALIVE
        ERROR_MESSAGE
        CUSTOM_MESSAGE
        IMPINJ_ENABLE_EXTENSIONS
        IMPINJ_ENABLE_EXTENSIONS_RESPONSE
    End Enum

    Public Enum StatusCode
        M_Success = 0
        M_UnsupportedMessage = 109
        A_Invalid = 400
    End Enum

    Public Enum GetReaderCapabilitiesRequestedData
        All
    End Enum
    Public Enum GetReaderConfigRequestedData
        All
        Identification
    End Enum
    Public Enum IdentificationType
        MAC
        EPC
    End Enum
    ''' <summary>
    ''' These values differ from LLRP's event types, where a ROSpec event is 2, an AISpec event 6
    ''' and an antenna event 8; here they are 0, 3 and 4.
    ''' </summary>
    Public Enum NotificationEventType
        ROSpecEvent
        ReportBufferFillWarning
        ReaderExceptionEvent
        AISpecEvent
        AntennaEvent
    End Enum
    Public Enum GPIPortState
        Low
        High
    End Enum
    Public Enum AirProtocols
        EPCGlobalClass1Gen2 = 1
    End Enum
    Public Enum ROSpecState
        Disabled
        Inactive
        Active
    End Enum
    Public Enum ROSpecStartTriggerType
        Null
        Immediate
    End Enum
    Public Enum ROSpecStopTriggerType
        None
    End Enum
    Public Enum AISpecStopTriggerType
        None
    End Enum
    Public Enum ROReportTriggerType
        UponNTagReportDataOrEndOfROSpec = 2
    End Enum
    Public Enum AccessSpecState
        Disabled
        Active
    End Enum
    Public Enum AccessSpecStopTriggerType
        Null
        Execution_Count
    End Enum
    Public Enum AccessReportTriggerType
        WhenAccessSpecIsComplete = 1
    End Enum
    Public Enum C1G2MemoryBank
        Reserved
        EPC
        TID
        User
    End Enum
    Public Enum C1G2WriteResultType
        Success
        Nonspecific_Tag_Error = 4
    End Enum
    Public Enum ROSpecEventType
        StartOfROSpec
        EndOfROSpec
    End Enum
    Public Enum AntennaEventType
        Disconnected
        Connected
    End Enum
    Public Enum ConnectionAttemptStatusType
        Success
    End Enum

    Public MustInherit Class Parameter
        Public SubParameters As New List(Of Parameter)

        Public ReadOnly Property Type As ParameterType
            Get
                Return If(TypeOf Me Is CustomParameter, ParameterType.CustomParameter, LLRPCodec.Code(Me.GetType()))
            End Get
        End Property
    End Class

    ' A received custom parameter of no registered class is kept as this, its body in Data.
    Public Class CustomParameter
        Inherits Parameter
        Public VendorIdentifier, ParameterSubtype As UInteger
        Public Data As Byte()

        Public Sub New()
            Dim H As UInteger() = LLRPCodec.TypeHead(Me.GetType())
            VendorIdentifier = H(1)
            ParameterSubtype = H(2)
        End Sub
    End Class

    Public MustInherit Class Message
        Public MessageID As UInteger
        Public SubParameters As New List(Of Parameter)
    End Class

    Public MustInherit Class ResponseMessage
        Inherits Message
        Public LLRPStatus As LLRPStatus
    End Class

    ' A received custom message of no registered class is kept as this, its body in Data.
    Public Class CUSTOM_MESSAGE
        Inherits Message
        Public VendorIdentifier, MessageSubtype As UInteger
        Public Data As Byte()

        Public Sub New()
            Dim H As UInteger() = LLRPCodec.TypeHead(Me.GetType())
            VendorIdentifier = H(1)
            MessageSubtype = H(2)
        End Sub
    End Class

    Public Class GET_SUPPORTED_VERSION : Inherits Message : End Class
    Public Class GET_SUPPORTED_VERSION_RESPONSE
        Inherits ResponseMessage
        Public CurrentVersion, SupportedVersion As UShort
    End Class

    Public Class SET_READER_CONFIG
        Inherits Message
        Public ResetToFactoryDefault As Boolean

        Public Sub New(MessageID As UInteger, ResetToFactoryDefault As Boolean)
            Me.MessageID = MessageID
            Me.ResetToFactoryDefault = ResetToFactoryDefault
        End Sub
    End Class

    Public Class GET_READER_CONFIG
        Inherits Message
        Public RequestedData As GetReaderConfigRequestedData
        Public AntennaID, GPIPortNum, GPOPortNum As UShort
    End Class

    Public Class GET_READER_CAPABILITIES
        Inherits Message
        Public RequestedData As GetReaderCapabilitiesRequestedData
    End Class

    Public Class ADD_ROSPEC
        Inherits Message
        Public ROSpec As ROSpec
    End Class

    Public Class ADD_ACCESSSPEC
        Inherits Message
        Public AccessSpec As AccessSpec
    End Class

    Public Class DELETE_ROSPEC : Inherits Message : Public ROSpecID As UInteger : End Class
    Public Class ENABLE_ROSPEC : Inherits Message : Public ROSpecID As UInteger : End Class
    Public Class DISABLE_ROSPEC : Inherits Message : Public ROSpecID As UInteger : End Class
    Public Class START_ROSPEC : Inherits Message : Public ROSpecID As UInteger : End Class
    Public Class DELETE_ACCESSSPEC : Inherits Message : Public AccessSpecID As UInteger : End Class
    Public Class ENABLE_ACCESSSPEC : Inherits Message : Public AccessSpecID As UInteger : End Class
    Public Class ENABLE_EVENTS_AND_REPORTS : Inherits Message : End Class
    Public Class KEEPALIVE : Inherits Message : End Class

    Public Class SET_READER_CONFIG_RESPONSE : Inherits ResponseMessage : End Class
    Public Class GET_READER_CONFIG_RESPONSE : Inherits ResponseMessage : End Class
    Public Class GET_READER_CAPABILITIES_RESPONSE : Inherits ResponseMessage : End Class
    Public Class ADD_ROSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class DELETE_ROSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class ENABLE_ROSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class DISABLE_ROSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class START_ROSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class ADD_ACCESSSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class DELETE_ACCESSSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class ENABLE_ACCESSSPEC_RESPONSE : Inherits ResponseMessage : End Class
    Public Class ERROR_MESSAGE : Inherits ResponseMessage : End Class

    Public Class RO_ACCESS_REPORT
        Inherits Message
        Public TagReportData As New List(Of TagReportData)
    End Class

    Public Class READER_EVENT_NOTIFICATION
        Inherits Message
        Public ReaderEventNotificationData As ReaderEventNotificationData
    End Class

    Public Class LLRPStatus
        Inherits Parameter
        Public StatusCode As StatusCode
        Public ErrorDescription As String

        Public Overrides Function ToString() As String
            Return StatusCode.ToString() & " " & ErrorDescription
        End Function
    End Class

    Public Class Identification
        Inherits Parameter
        Public IDType As IdentificationType
        Public ReaderID As List(Of Byte)
    End Class

    ''' <summary>
    ''' Holds four of LLRP's fields; the flags for settable antenna properties and for a UTC clock
    ''' are left out.
    ''' </summary>
    Public Class GeneralDeviceCapabilities
        Inherits Parameter
        Public DeviceManufacturerName, ModelName As UInteger
        Public ReaderFirmwareVersion As String
        Public MaxNumberOfAntennaSupported As UShort
    End Class

    Public Class ReceiveSensitivityTableEntry
        Inherits Parameter
        Public Index As UShort
        Public ReceiveSensitivityValue As Short
    End Class

    ''' <summary>
    ''' RegulatoryCapabilities lacks LLRP's country code and communications standard fields, and
    ''' both classes keep any contents only in SubParameters.
    ''' </summary>
    Public Class RegulatoryCapabilities : Inherits Parameter : End Class
    Public Class UHFBandCapabilities : Inherits Parameter : End Class

    ' TransmitPowerValue in hundredths of dBm.
    Public Class TransmitPowerLevelTableEntry
        Inherits Parameter
        Public Index As UShort
        Public TransmitPowerValue As Short
    End Class

    Public Class ReaderEventNotificationSpec
        Inherits Parameter
        Public EventNotificationState As New List(Of EventNotificationState)
    End Class

    Public Class EventNotificationState
        Inherits Parameter
        Public EventType As NotificationEventType
        Public NotificationState As Boolean

        Public Sub New(EventType As NotificationEventType, NotificationState As Boolean)
            Me.EventType = EventType
            Me.NotificationState = NotificationState
        End Sub
    End Class

    Public Class AntennaConfiguration
        Inherits Parameter
        Public AntennaID As UShort
        Public RFReceiver As New List(Of RFReceiver)
        Public RFTransmitter As New List(Of RFTransmitter)
        Public AirProtocolInventoryCommandSettings As New List(Of Parameter)

        Public Sub New(AntennaID As UShort)
            Me.AntennaID = AntennaID
        End Sub
    End Class

    Public Class RFReceiver
        Inherits Parameter
        Public ReceiverSensitivity As UShort

        Public Sub New(ReceiverSensitivity As UShort)
            Me.ReceiverSensitivity = ReceiverSensitivity
        End Sub
    End Class

    Public Class RFTransmitter
        Inherits Parameter
        Public HopTableID, ChannelIndex, TransmitPower As UShort

        Public Sub New(HopTableID As UShort, ChannelIndex As UShort, TransmitPower As UShort)
            Me.HopTableID = HopTableID
            Me.ChannelIndex = ChannelIndex
            Me.TransmitPower = TransmitPower
        End Sub
    End Class

    Public Class C1G2InventoryCommand
        Inherits Parameter
        Public TagInventoryStateAware As Boolean

        Public Sub New(TagInventoryStateAware As Boolean)
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub
    End Class

    Public Class C1G2RFControl
        Inherits Parameter
        Public ModeIndex, Tari As UShort

        Public Sub New(ModeIndex As UShort, Tari As UShort)
            Me.ModeIndex = ModeIndex
            Me.Tari = Tari
        End Sub
    End Class

    Public Class C1G2SingulationControl
        Inherits Parameter
        Public Session As Byte
        Public TagPopulation As UShort
        Public TagTransitTime As UInteger

        Public Sub New(Session As Byte, TagPopulation As UShort, TagTransitTime As UInteger)
            Me.Session = Session
            Me.TagPopulation = TagPopulation
            Me.TagTransitTime = TagTransitTime
        End Sub
    End Class

    Public Class GPIPortCurrentState
        Inherits Parameter
        Public GPIPortNum As UShort
        Public Config As Boolean
        Public State As GPIPortState

        Public Sub New(GPIPortNum As UShort, Config As Boolean, State As GPIPortState)
            Me.GPIPortNum = GPIPortNum
            Me.Config = Config
            Me.State = State
        End Sub
    End Class

    Public Class GPOWriteData
        Inherits Parameter
        Public GPOPortNumber As UShort
        Public GPOData As Boolean

        Public Sub New(GPOPortNumber As UShort, GPOData As Boolean)
            Me.GPOPortNumber = GPOPortNumber
            Me.GPOData = GPOData
        End Sub
    End Class

    ''' <summary>
    ''' Boundary, AISpec and report spec ride in SubParameters; LLRP requires a ROBoundarySpec and
    ''' at least one spec in every ROSpec, which nothing here checks.
    ''' </summary>
    Public Class ROSpec
        Inherits Parameter
        Public ROSpecID As UInteger
        Public Priority As Byte
        Public CurrentState As ROSpecState

        Public Sub New(ROSpecID As UInteger, Priority As Byte, CurrentState As ROSpecState)
            Me.ROSpecID = ROSpecID
            Me.Priority = Priority
            Me.CurrentState = CurrentState
        End Sub
    End Class

    Public Class ROBoundarySpec
        Inherits Parameter
        Public ROSpecStartTrigger As ROSpecStartTrigger
        Public ROSpecStopTrigger As ROSpecStopTrigger
    End Class

    Public Class ROSpecStartTrigger
        Inherits Parameter
        Public ROSpecStartTriggerType As ROSpecStartTriggerType

        Public Sub New(ROSpecStartTriggerType As ROSpecStartTriggerType)
            Me.ROSpecStartTriggerType = ROSpecStartTriggerType
        End Sub
    End Class

    Public Class ROSpecStopTrigger
        Inherits Parameter
        Public ROSpecStopTriggerType As ROSpecStopTriggerType
        Public DurationTriggerValue As UInteger

        Public Sub New(ROSpecStopTriggerType As ROSpecStopTriggerType, DurationTriggerValue As UInteger)
            Me.ROSpecStopTriggerType = ROSpecStopTriggerType
            Me.DurationTriggerValue = DurationTriggerValue
        End Sub
    End Class

    Public Class AISpec
        Inherits Parameter
        Public AntennaIDs As New List(Of UShort)
    End Class

    Public Class AISpecStopTrigger
        Inherits Parameter
        Public AISpecStopTriggerType As AISpecStopTriggerType
        Public DurationTrigger As UInteger

        Public Sub New(AISpecStopTriggerType As AISpecStopTriggerType, DurationTrigger As UInteger)
            Me.AISpecStopTriggerType = AISpecStopTriggerType
            Me.DurationTrigger = DurationTrigger
        End Sub
    End Class

    Public Class InventoryParameterSpec
        Inherits Parameter
        Public InventoryParameterSpecID As UShort
        Public ProtocolID As AirProtocols

        Public Sub New(InventoryParameterSpecID As UShort, ProtocolID As AirProtocols)
            Me.InventoryParameterSpecID = InventoryParameterSpecID
            Me.ProtocolID = ProtocolID
        End Sub
    End Class

    Public Class ROReportSpec
        Inherits Parameter
        Public ROReportTrigger As ROReportTriggerType
        Public N As UShort

        Public Sub New(ROReportTrigger As ROReportTriggerType, N As UShort)
            Me.ROReportTrigger = ROReportTrigger
            Me.N = N
        End Sub
    End Class

    Public Class TagReportContentSelector
        Inherits Parameter
        Public EnableROSpecID, EnableSpecIndex, EnableInventoryParameterSpecID, EnableAntennaID, EnableChannelIndex,
               EnablePeakRSSI, EnableFirstSeenTimestamp, EnableLastSeenTimestamp, EnableTagSeenCount, EnableAccessSpecID As Boolean
    End Class

    Public Class C1G2EPCMemorySelector
        Inherits Parameter
        Public EnableCRC, EnablePCBits As Boolean

        Public Sub New(EnableCRC As Boolean, EnablePCBits As Boolean)
            Me.EnableCRC = EnableCRC
            Me.EnablePCBits = EnablePCBits
        End Sub
    End Class

    ''' <summary>
    ''' The stop trigger and AccessCommand ride in SubParameters; LLRP requires both in every
    ''' AccessSpec, which nothing here checks.
    ''' </summary>
    Public Class AccessSpec
        Inherits Parameter
        Public AccessSpecID As UInteger
        Public AntennaID As UShort
        Public ProtocolID As AirProtocols
        Public CurrentState As AccessSpecState
        Public ROSpecID As UInteger

        Public Sub New(AccessSpecID As UInteger, AntennaID As UShort, ProtocolID As AirProtocols, CurrentState As AccessSpecState, ROSpecID As UInteger)
            Me.AccessSpecID = AccessSpecID
            Me.AntennaID = AntennaID
            Me.ProtocolID = ProtocolID
            Me.CurrentState = CurrentState
            Me.ROSpecID = ROSpecID
        End Sub
    End Class

    Public Class AccessSpecStopTrigger
        Inherits Parameter
        Public AccessSpecStopTrigger As AccessSpecStopTriggerType
        Public OperationCountValue As UShort

        Public Sub New(AccessSpecStopTrigger As AccessSpecStopTriggerType, OperationCountValue As UShort)
            Me.AccessSpecStopTrigger = AccessSpecStopTrigger
            Me.OperationCountValue = OperationCountValue
        End Sub
    End Class

    ''' <summary>
    ''' AccessCommand is empty here, its tag spec and operations going in SubParameters in the order
    ''' they were added, while LLRP's AccessCommand takes its tag spec first and then at least one
    ''' operation.
    ''' </summary>
    Public Class AccessCommand : Inherits Parameter : End Class
    Public Class C1G2TagSpec : Inherits Parameter : End Class

    ' Pointer, MaskBitCount and DataBitCount in bits.
    Public Class C1G2TargetTag
        Inherits Parameter
        Public MB As C1G2MemoryBank
        Public Match As Boolean
        Public Pointer, MaskBitCount, DataBitCount As UShort
        ''' <summary>
        ''' Mask and data are byte arrays beside their own bit counts and are written apart, where
        ''' LLRP sends each as a single bit-counted field.
        ''' </summary>
        Public TagMask, TagData As Byte()

        Public Sub New(MB As C1G2MemoryBank, Match As Boolean, Pointer As UShort, MaskBitCount As UShort, TagMask As Byte(), DataBitCount As UShort, TagData As Byte())
            Me.MB = MB
            Me.Match = Match
            Me.Pointer = Pointer
            Me.MaskBitCount = MaskBitCount
            Me.TagMask = TagMask
            Me.DataBitCount = DataBitCount
            Me.TagData = TagData
        End Sub
    End Class

    Public Class C1G2Write
        Inherits Parameter
        Public OpSpecID As UShort
        Public AccessPassword As UInteger
        Public MB As C1G2MemoryBank
        Public WordPointer As UShort
        Public WriteData As List(Of UShort)

        Public Sub New(OpSpecID As UShort, AccessPassword As UInteger, MB As C1G2MemoryBank, WordPointer As UShort, WriteData As List(Of UShort))
            Me.OpSpecID = OpSpecID
            Me.AccessPassword = AccessPassword
            Me.MB = MB
            Me.WordPointer = WordPointer
            Me.WriteData = WriteData
        End Sub
    End Class

    Public Class AccessReportSpec
        Inherits Parameter
        Public AccessReportTrigger As AccessReportTriggerType

        Public Sub New(AccessReportTrigger As AccessReportTriggerType)
            Me.AccessReportTrigger = AccessReportTrigger
        End Sub
    End Class

    ''' <summary>
    ''' Empty here: EPC, antenna and RSSI parameters ride in SubParameters, where LLRP's
    ''' TagReportData opens with a required EPC parameter that nothing here checks.
    ''' </summary>
    Public Class TagReportData : Inherits Parameter : End Class

    Public Class AntennaID
        Inherits Parameter
        Public AntennaID As UShort
    End Class

    Public Class PeakRSSI
        Inherits Parameter
        Public PeakRSSI As SByte
    End Class

    Public Class C1G2PC
        Inherits Parameter
        Public PCBits As UShort
    End Class

    Public Class EPCData
        Inherits Parameter
        Public EPCAsWords As UShort()
    End Class

    ''' <summary>
    ''' An EPC96 holds a word array of any length as an EPCData does, while LLRP's EPC-96 always
    ''' carries exactly 96 bits.
    ''' </summary>
    Public Class EPC96 : Inherits EPCData : End Class

    Public Class AccessSpecID
        Inherits Parameter
        Public AccessSpecID As UInteger
    End Class

    Public Class C1G2WriteOpSpecResult
        Inherits Parameter
        Public Result As C1G2WriteResultType
        Public OpSpecID, NumWordsWritten As UShort
    End Class

    ''' <summary>
    ''' No timestamp: LLRP's ReaderEventNotificationData opens with a required UTC timestamp or
    ''' uptime, while here only SubParameters carries the event parameters.
    ''' </summary>
    Public Class ReaderEventNotificationData : Inherits Parameter : End Class

    Public Class ROSpecEvent
        Inherits Parameter
        Public EventType As ROSpecEventType
        Public ROSpecID, PreemptingROSpecID As UInteger
    End Class

    Public Class AntennaEvent
        Inherits Parameter
        Public EventType As AntennaEventType
        Public AntennaID As UShort
    End Class

    Public Class ConnectionAttemptEvent
        Inherits Parameter
        Public Status As ConnectionAttemptStatusType
    End Class

    Public Class ConnectionCloseEvent : Inherits Parameter : End Class

    ' The wire: a message or parameter is its head (type code; vendor and subtype, 0 unless custom; message
    ' id, 0 for a parameter), its body length and body: the public fields in name order, a parameter as a
    ' presence flag and the parameter, a list or array as count and items, a string as BinaryWriter writes
    ' it, any other value as Int64. Decoding finds the class by the head among the registered ones.
    Public Class LLRPCodec
        Friend Const VENDOR As UInteger = 25882
        Private Shared ReadOnly Types As New Dictionary(Of String, Type)

        Shared Sub New()
            Register(GetType(Parameter).Namespace, GetType(Parameter))
            Register(GetType(Parameter).Namespace, GetType(Message))
        End Sub

        Friend Shared Sub Register(Ns As String, Base As Type)
            For Each T As Type In GetType(LLRPCodec).Assembly.GetTypes()
                If T.Namespace = Ns AndAlso T.IsSubclassOf(Base) AndAlso Not T.IsAbstract Then
                    SyncLock Types
                        Types(String.Join("/", TypeHead(T))) = T
                    End SyncLock
                End If
            Next
        End Sub

        Friend Shared Function Code(T As Type) As Integer
            Return [Enum].Parse(If(T.IsSubclassOf(GetType(Message)), GetType(MessageType), GetType(ParameterType)), T.Name)
        End Function

        Friend Shared Function TypeHead(T As Type) As UInteger()
            Dim Custom As Type = If(T.IsSubclassOf(GetType(Message)), GetType(CUSTOM_MESSAGE), GetType(CustomParameter))
            If T.IsSubclassOf(Custom) Then Return New UInteger() {Code(Custom), VENDOR, Code(T)}
            Return New UInteger() {Code(T), 0, 0}
        End Function

        Private Shared Function Head(O As Object) As UInteger()
            Dim H As UInteger() = TypeHead(O.GetType())
            If TypeOf O Is CustomParameter Then H = New UInteger() {ParameterType.CustomParameter, O.VendorIdentifier, O.ParameterSubtype}
            If TypeOf O Is CUSTOM_MESSAGE Then H = New UInteger() {MessageType.CUSTOM_MESSAGE, O.VendorIdentifier, O.MessageSubtype}
            ' Every head is four 32-bit words, message id 0 for a parameter, where LLRP gives a
            ' message two bytes of version and type before its length and id, and a parameter at
            ' most a 16-bit type and 16-bit length.
            Return {H(0), H(1), H(2), If(TypeOf O Is Message, DirectCast(O, Message).MessageID, 0UI)}
        End Function

        Private Shared Function Fields(T As Type) As IEnumerable(Of Reflection.FieldInfo)
            Return T.GetFields().Where(Function(F) F.DeclaringType IsNot GetType(CustomParameter) AndAlso F.DeclaringType IsNot GetType(CUSTOM_MESSAGE) AndAlso F.Name <> "MessageID").OrderBy(Function(F) F.Name)
        End Function

        Public Shared Sub Send(S As IO.Stream, M As Message)
            Dim Ms As New IO.MemoryStream
            Put(New IO.BinaryWriter(Ms), M)
            SyncLock S
                Ms.WriteTo(S)
            End SyncLock
        End Sub

        Public Shared Function Receive(S As IO.Stream) As Message
            Return Take(New IO.BinaryReader(S))
        End Function

        Private Shared Sub Put(W As IO.BinaryWriter, O As Object)
            Dim Ms As New IO.MemoryStream, B As New IO.BinaryWriter(Ms)
            If O.GetType() Is GetType(CustomParameter) OrElse O.GetType() Is GetType(CUSTOM_MESSAGE) Then
                B.Write(CType(O.Data, Byte()))
            Else
                For Each F In Fields(O.GetType())
                    PutValue(B, F.FieldType, F.GetValue(O))
                Next
            End If
            For Each H As UInteger In Head(O)
                W.Write(H)
            Next
            ' The length counts the body only and, like every BinaryWriter number, is
            ' little-endian, while an LLRP length includes the header and all LLRP fields are
            ' big-endian.
            W.Write(CInt(Ms.Length))
            W.Write(Ms.ToArray())
        End Sub

        Private Shared Function Take(R As IO.BinaryReader) As Object
            Dim H As UInteger() = {R.ReadUInt32(), R.ReadUInt32(), R.ReadUInt32(), R.ReadUInt32()}
            Dim Body As Byte() = R.ReadBytes(R.ReadInt32())
            Dim T As Type = Nothing, O As Object
            SyncLock Types
                Types.TryGetValue(String.Join("/", H.Take(3)), T)
            End SyncLock
            If T Is Nothing Then
                O = If(H(0) = MessageType.CUSTOM_MESSAGE, New CUSTOM_MESSAGE, New CustomParameter)
                O.Data = Body
            Else
                O = Runtime.Serialization.FormatterServices.GetUninitializedObject(T)
                Dim B As New IO.BinaryReader(New IO.MemoryStream(Body))
                For Each F In Fields(T)
                    F.SetValue(O, TakeValue(B, F.FieldType))
                Next
            End If
            If TypeOf O Is Message Then O.MessageID = H(3)
            If TypeOf O Is CustomParameter Then
                O.VendorIdentifier = H(1)
                O.ParameterSubtype = H(2)
            ElseIf TypeOf O Is CUSTOM_MESSAGE Then
                O.VendorIdentifier = H(1)
                O.MessageSubtype = H(2)
            End If
            Return O
        End Function

        Private Shared Function Item(T As Type) As Type
            Return If(T.IsArray, T.GetElementType(), T.GetGenericArguments()(0))
        End Function

        Private Shared Sub PutValue(W As IO.BinaryWriter, T As Type, V As Object)
            If GetType(Parameter).IsAssignableFrom(T) Then
                W.Write(V IsNot Nothing)
                If V IsNot Nothing Then Put(W, V)
            ElseIf T Is GetType(String) Then
                W.Write(CStr(If(V, "")))
            ElseIf GetType(IList).IsAssignableFrom(T) Then
                Dim L As IList = V
                ' A null list goes out as count -1 and TakeValue returns Nothing for it; LLRP
                ' arrays carry only a 16-bit count, so they cannot be null.
                W.Write(If(L Is Nothing, -1, L.Count))
                If L IsNot Nothing Then
                    For Each X In L
                        PutValue(W, Item(T), X)
                    Next
                End If
            Else
                ' Numbers, Booleans and enums each take eight bytes as Int64 whatever their
                ' declared width, where LLRP packs each field in its own width, a Boolean in one
                ' bit.
                W.Write(Convert.ToInt64(V))
            End If
        End Sub

        Private Shared Function TakeValue(R As IO.BinaryReader, T As Type) As Object
            If GetType(Parameter).IsAssignableFrom(T) Then Return If(R.ReadBoolean(), Take(R), Nothing)
            If T Is GetType(String) Then Return R.ReadString()
            If T.IsEnum Then Return [Enum].ToObject(T, R.ReadInt64())
            If Not GetType(IList).IsAssignableFrom(T) Then Return Convert.ChangeType(R.ReadInt64(), T)
            Dim N As Integer = R.ReadInt32()
            If N < 0 Then Return Nothing
            Dim L As IList = If(T.IsArray, Array.CreateInstance(Item(T), N), Activator.CreateInstance(T))
            For I As Integer = 0 To N - 1
                Dim X As Object = TakeValue(R, Item(T))
                If T.IsArray Then L(I) = X Else L.Add(X)
            Next
            Return L
        End Function
    End Class
End Namespace
