' Replacement of the maker's array helpers: only the members the program calls.
Namespace NorthernApex.Utility
    Public Class ArrayEx
        ' Each value as uppercase hex of its full width (2 digits a byte, 4 a word) after Prefix, joined
        ' by Separator: AsString({&H0, &H1A}, "-") = "0x00-0x1A", with Prefix "" "00-1A".
        Public Shared Function AsString(Values As Array, Separator As String, Optional Prefix As String = "0x") As String
            Dim Fmt As String = "{0:X" & (2 * (Buffer.ByteLength(Values) \ Math.Max(Values.Length, 1))) & "}"
            Return String.Join(Separator, Values.Cast(Of Object).Select(Function(v) Prefix & String.Format(Fmt, v)))
        End Function

        Public Shared Function Concat(Of T)(First As T(), Second As T()) As T()
            Return Enumerable.Concat(First, Second).ToArray()
        End Function

        Public Shared Function GetSubset(Of T)(Values As T(), Start As Integer, Count As Integer) As T()
            Dim Subset(Count - 1) As T
            Array.Copy(Values, Start, Subset, 0, Count)
            Return Subset
        End Function
    End Class

    ' Collects words as big-endian bytes.
    Public Class ByteWriter
        Private ReadOnly mData As New List(Of Byte)

        Public Sub Write(Words As UShort())
            For Each W As UShort In Words
                mData.Add(CByte(W >> 8))
                mData.Add(CByte(W And &HFF))
            Next
        End Sub

        Public ReadOnly Property Data() As Byte()
            Get
                Return mData.ToArray()
            End Get
        End Property
    End Class
End Namespace
