' Replacement of the maker's Impinj LLRP extensions: the custom parameters, messages and enums the program
' uses, and the factories that make received ones decode to these classes.
Namespace NorthernApex.RFID.Impinj.LLRP
    Public Enum ImpinjInventorySearchType
        ReaderSelected
        SingleTarget
        DualTarget
        SingleTargetWithSuppression
    End Enum
    Public Enum ImpinjGPOMode
        LLRPConnectionStatus = 3
        ReaderInventoryStatus = 5
    End Enum
    Public Enum ImpinjSerializedTIDMode
        Disabled
        Enabled
    End Enum

    ''' <summary>
    ''' Classes found here are keyed by heads whose subtype is their ParameterType or MessageType
    ''' value, 49 for ImpinjInventorySearchMode and 1030 for IMPINJ_ENABLE_EXTENSIONS, not the
    ''' subtype numbers the reader's own extension uses.
    ''' </summary>
    Public Class ParameterFactory
        Public Shared Sub Register()
            LLRPCodec.Register(GetType(ParameterFactory).Namespace, GetType(Parameter))
        End Sub
    End Class

    Public Class MessageFactory
        Public Shared Sub Register()
            LLRPCodec.Register(GetType(MessageFactory).Namespace, GetType(EPCglobal.LLRP.Message))
        End Sub
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS
        Inherits CUSTOM_MESSAGE

        Public Sub New(MessageID As UInteger)
            Me.MessageID = MessageID
        End Sub
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS_RESPONSE
        Inherits CUSTOM_MESSAGE
        Public LLRPStatus As LLRPStatus
    End Class

    Public Class ImpinjInventorySearchMode
        Inherits CustomParameter
        Public InventorySearchMode As ImpinjInventorySearchType

        Public Sub New(InventorySearchMode As ImpinjInventorySearchType)
            Me.InventorySearchMode = InventorySearchMode
        End Sub
    End Class

    Public Class ImpinjAdvancedGPOConfiguration
        Inherits CustomParameter
        Public GPOPortNum As UShort
        Public GPOMode As ImpinjGPOMode

        Public Sub New(GPOPortNum As UShort, GPOMode As ImpinjGPOMode)
            Me.GPOPortNum = GPOPortNum
            Me.GPOMode = GPOMode
        End Sub
    End Class

    Public Class ImpinjTagReportContentSelector : Inherits CustomParameter : End Class

    Public Class ImpinjEnableSerializedTID
        Inherits CustomParameter
        Public SerializedTIDMode As ImpinjSerializedTIDMode

        Public Sub New(SerializedTIDMode As ImpinjSerializedTIDMode)
            Me.SerializedTIDMode = SerializedTIDMode
        End Sub
    End Class

    Public Class ImpinjSerializedTID
        Inherits CustomParameter
        Public TID As List(Of UShort)
    End Class

    Public Class ImpinjDetailedVersion
        Inherits CustomParameter
        Public SerialNumber As String
    End Class
End Namespace
