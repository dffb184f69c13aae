' Replacement of the maker's tag tracking and tag value classes: only the members the program calls.
Namespace NorthernApex.GalaxyTrack
    ' A tag is New when not seen for more than MaxSightingDeadTimeMs, else Seen. Expired sightings are
    ' dropped at most every ResolutionMs.
    Public Class TagManager
        Public Enum TagStatus
            [New]
            Seen
        End Enum

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property PfTimeoutMs As Integer
        Private ReadOnly mDeadTimeMs, mResolutionMs As Integer
        Private ReadOnly mLastSeen As New Dictionary(Of String, DateTime)
        Private mLastPurge As DateTime = DateTime.UtcNow

        Public Sub New(Id As Integer, PfTimeoutMs As Integer, MaxSightingDeadTimeMs As Integer, ResolutionMs As Integer)
            Me.Id = Id
            Me.PfTimeoutMs = PfTimeoutMs
            mDeadTimeMs = MaxSightingDeadTimeMs
            mResolutionMs = ResolutionMs
        End Sub

        Public Function AddTag(TagHex As String) As TagStatus
            Dim Now As DateTime = DateTime.UtcNow
            Dim Last As DateTime
            SyncLock mLastSeen
                If (Now - mLastPurge).TotalMilliseconds >= mResolutionMs Then
                    For Each K In mLastSeen.Where(Function(e) (Now - e.Value).TotalMilliseconds > mDeadTimeMs).Select(Function(e) e.Key).ToList()
                        mLastSeen.Remove(K)
                    Next
                    mLastPurge = Now
                End If
                AddTag = If(mLastSeen.TryGetValue(TagHex, Last) AndAlso (Now - Last).TotalMilliseconds <= mDeadTimeMs, TagStatus.Seen, TagStatus.New)
                mLastSeen(TagHex) = Now
            End SyncLock
        End Function
    End Class
End Namespace

Namespace NorthernApex.GalaxyTrack.TagStructure
    Public Class Tag96
        ' The 96-bit EPC as one unsigned number.
        Public ReadOnly Property TagValue As Decimal

        Private Sub New(Value As Decimal)
            TagValue = Value
        End Sub

        ' TagHex: PC word and EPC words in hex (EPCMemory.GetHexStringFull). Converts only 28 hex digits
        ' whose PC length field (bits 15..11) says 6 words; anything else gives Nothing.
        Public Shared Function TryConvertTagHexToTag96(TagHex As String) As Tag96
            If TagHex Is Nothing OrElse TagHex.Length <> 28 Then Return Nothing
            Dim PC As Integer = 0
            Dim Value As Decimal = 0
            For i As Integer = 0 To 27
                Dim Digit As Integer = "0123456789ABCDEF".IndexOf(Char.ToUpperInvariant(TagHex(i)))
                If Digit < 0 Then Return Nothing
                If i < 4 Then PC = PC * 16 + Digit Else Value = Value * 16 + Digit
            Next
            Return If(PC >> 11 = 6, New Tag96(Value), Nothing)
        End Function
    End Class
End Namespace
