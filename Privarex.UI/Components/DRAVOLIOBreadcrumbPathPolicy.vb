' Stateless helpers that normalize breadcrumb input before layout or navigation use it. Item and
' separator text are trimmed and capped, and indexes are clamped into the item range for both
' direct selection and relative moves. The default separator glyph is swapped for right-to-left
' cultures, and segment counts are capped. Two shared flags always return True and feed the
' readiness manifest.
Imports Privarex.UI.Localization

Namespace Components
    ''' <summary>
    ''' Politica comun de normalizacion y seleccion para rutas breadcrumb.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBreadcrumbPathPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeItemText(value As String) As String
            Dim normalized = If(value, String.Empty).Trim()
            ' Null becomes empty, and trimming happens before the 72-character cap, so surrounding
            ' spaces don't use up the limit.
            If normalized.Length > 72 Then normalized = normalized.Substring(0, 72)
            Return normalized
        End Function

        Friend Shared Function NormalizeSeparatorText(value As String) As String
            Dim normalized = If(value, String.Empty).Trim()
            ' A blank or null separator falls back to the default glyph, and longer separators
            ' keep only their first three characters.
            If normalized.Length = 0 Then Return "›"
            If normalized.Length > 3 Then normalized = normalized.Substring(0, 3)
            Return normalized
        End Function

        Friend Shared Function NormalizeSelectedIndex(value As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then Return -1
            ' Out-of-range values on either side select the last item. With 5 items, -1 and 9 both
            ' give 4, and an empty list gives -1.
            If value < 0 Then Return itemCount - 1
            If value >= itemCount Then Return itemCount - 1
            Return value
        End Function

        Friend Shared Function ResolveMoveIndex(currentIndex As Integer, delta As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then Return -1
            ' The current index is normalized first, so an invalid current index starts from the
            ' last item. Moves clamp rather than wrap: current -1, delta -2 and count 5 give 4 - 2
            ' = 2, while current 3 with delta 10 gives 4.
            Dim normalizedCurrent = NormalizeSelectedIndex(currentIndex, itemCount)
            Dim candidate = normalizedCurrent + delta
            If candidate < 0 Then candidate = 0
            If candidate >= itemCount Then candidate = itemCount - 1
            Return candidate
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Friend Shared Function ResolveSeparatorForDirection(separatorText As String, isRtl As Boolean) As String
            Dim separator = NormalizeSeparatorText(separatorText)
            ' Only the default glyph is mirrored for right-to-left; custom separators are returned
            ' as normalized.
            If isRtl AndAlso String.Equals(separator, "›", StringComparison.Ordinal) Then Return "‹"
            Return separator
        End Function

        Friend Shared Function NormalizeSegmentCount(count As Integer) As Integer
            If count < 0 Then Return 0
            ' Negative counts become 0, and anything above 16 is capped at 16.
            Return Math.Min(count, 16)
        End Function

        Friend Shared ReadOnly Property HasOverflowCollapsePolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoRouterOrHistoryStack As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
End Namespace
