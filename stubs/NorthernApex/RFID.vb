' Replacement of the maker's RFID tables, reader names and tag memory classes: only the members the program calls.

' Names MfrName/ModelName return. Global namespace: in a caller importing NorthernApex.RFID, a
' member IMPINJ there would lose to the namespace NorthernApex.RFID.Impinj.
Public Module ReaderNames
    Public Const UNCONFIGURED As String = "UNCONFIGURED"
    Public Const NORTHERN_APEX As String = "NORTHERN_APEX"
    Public Const IMPINJ As String = "IMPINJ"
    Public Const REV_B As String = "REV_B"
    Public Const NAC9_SSA As String = "NAC9_SSA"
    Public Const REV_C As String = "REV_C"
    Public Const REV_C_2 As String = "REV_C_2"
    Public Const REV_C_3 As String = "REV_C_3"
End Module

Namespace NorthernApex.RFID
    ' The reader's levels by LLRP table index. Lookups give the nearest entry; an empty table gives index
    ' 0 and the level asked for.
    Public MustInherit Class LevelTable
        Protected ReadOnly mLevels As New Dictionary(Of UShort, Double)

        Public Sub Clear()
            mLevels.Clear()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mLevels.Count
            End Get
        End Property

        Protected Function ClosestIndex(Level As Double) As UShort
            Return mLevels.OrderBy(Function(e) Math.Abs(e.Value - Level)).Select(Function(e) e.Key).FirstOrDefault()
        End Function

        Protected Function Closest(Level As Double) As Double
            Return If(mLevels.Count = 0, Level, mLevels(ClosestIndex(Level)))
        End Function
    End Class

    ' Add takes LLRP TransmitPowerValue, hundredths of dBm (3000 = 30.00 dBm); lookups use dBm.
    Public Class TransmitPowerTable
        Inherits LevelTable

        Public Sub Add(Index As UShort, Value As Integer)
            mLevels(Index) = Value / 100
        End Sub

        Public Function GetTxPowerIndex(TxPower_dBm As Double) As UShort
            Return ClosestIndex(TxPower_dBm)
        End Function

        Public Function FindClosestTxPower(TxPower_dBm As Double) As Double
            Return Closest(TxPower_dBm)
        End Function
    End Class

    ' Values in dBm as the reader reports them (e.g. -80 to -30).
    Public Class ReceiveSensitivityTable
        Inherits LevelTable

        Public Sub Add(Index As UShort, Value_dBm As Integer)
            mLevels(Index) = Value_dBm
        End Sub

        Public Function GetRxSensitivityIndex(RxSensitivity_dBm As Integer) As UShort
            Return ClosestIndex(RxSensitivity_dBm)
        End Function

        Public Function FindClosestRxSensitivity(RxSensitivity_dBm As Integer) As Integer
            Return CInt(Closest(RxSensitivity_dBm))
        End Function
    End Class
End Namespace

Namespace NorthernApex.RFID.EPCglobal.TDS
    Public MustInherit Class EPCEncoding
        Public MustOverride Function GetHexStringFull() As String
    End Class

    ' A tag's EPC bank: PC word and EPC words.
    Public Class EPCMemory
        Inherits EPCEncoding
        Private ReadOnly mEPC As UShort()
        Public ReadOnly Property ProtocolControl As UShort

        Public Sub New(PC As UShort, EPC As UShort())
            ProtocolControl = PC
            mEPC = CType(EPC.Clone(), UShort())
        End Sub

        Public Function GetEPCData() As UShort()
            Return CType(mEPC.Clone(), UShort())
        End Function

        Public Function GetFullData() As UShort()
            Return Utility.ArrayEx.Concat({ProtocolControl}, mEPC)
        End Function

        Public Function GetFullDataAsBytes() As Byte()
            Dim Writer As New Utility.ByteWriter()
            Writer.Write(GetFullData())
            Return Writer.Data
        End Function

        Public Overrides Function GetHexStringFull() As String
            Return Utility.ArrayEx.AsString(GetFullData(), "", "")
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("PC={0:X4} EPC={1}", ProtocolControl, Utility.ArrayEx.AsString(mEPC, "", ""))
        End Function
    End Class

    Public Class EPCEncodingFactory
        Public Shared Function Create(PC As UShort, EPC As UShort()) As EPCEncoding
            Return New EPCMemory(PC, EPC)
        End Function

        Public Shared Function Create(Encoding As EPCEncoding) As EPCEncoding
            Dim M As EPCMemory = TryCast(Encoding, EPCMemory)
            Return If(M Is Nothing, Nothing, New EPCMemory(M.ProtocolControl, M.GetEPCData()))
        End Function
    End Class
End Namespace
