' Computes caret targets for keyboard movement across the wrapped rows of a
' DRAVOLIOTextParagraphLayout: up, down, row start and row end. Each move first finds the row that
' holds the current index. Up and down moves then map a horizontal pixel position onto the target
' row through that row's inline layout. Callers can get a preferred X once with GetPreferredX and
' pass it to successive up and down moves, so the column is kept across short rows; passing
' Nothing uses the current caret X.
Imports SkiaSharp

Namespace TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineVisualNavigation
        Friend Function MoveVisualLineUp(layout As DRAVOLIOTextParagraphLayout, currentTextIndex As Integer, preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0

            Dim current As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If current Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            ' Moving up from the first row in Lines lands at index 0, the start of the text.
            Dim targetWrapped As Integer = current.WrappedLineIndex - 1
            If targetWrapped < 0 Then Return 0

            Return ResolveIndexOnVisualLine(layout, targetWrapped, currentTextIndex, preferredX)
        End Function

        Friend Function MoveVisualLineDown(layout As DRAVOLIOTextParagraphLayout, currentTextIndex As Integer, preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0

            Dim current As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If current Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            Dim targetWrapped As Integer = current.WrappedLineIndex + 1
            ' Moving down past the last row in Lines lands at the end of the text.
            If targetWrapped >= layout.LineCount Then Return layout.Text.Length

            Return ResolveIndexOnVisualLine(layout, targetWrapped, currentTextIndex, preferredX)
        End Function

        Friend Function MoveToVisualLineStart(layout As DRAVOLIOTextParagraphLayout, currentTextIndex As Integer) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0

            Dim current As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If current Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            Return current.StartIndex
        End Function

        Friend Function MoveToVisualLineEnd(layout As DRAVOLIOTextParagraphLayout, currentTextIndex As Integer) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0

            Dim current As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If current Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            ' EndIndexExclusive is the index just after the row's last character. If the next row
            ' starts at that same index, GetLineFromTextIndex resolves it to the earlier row.
            Return current.EndIndexExclusive
        End Function

        Friend Function GetPreferredX(layout As DRAVOLIOTextParagraphLayout, currentTextIndex As Integer) As Single
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0.0F
            Return layout.GetCaretPoint(currentTextIndex).X
        End Function

        Private Shared Function ResolveIndexOnVisualLine(layout As DRAVOLIOTextParagraphLayout,
                                                         wrappedLineIndex As Integer,
                                                         currentTextIndex As Integer,
                                                         preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            If wrappedLineIndex < 0 Then Return 0
            If wrappedLineIndex >= layout.LineCount Then Return layout.Text.Length

            ' Lines is indexed by WrappedLineIndex; both layout builders assign it as the row's
            ' position in the list.
            Dim targetLine As DRAVOLIOTextWrappedLine = layout.Lines(wrappedLineIndex)
            If targetLine Is Nothing OrElse targetLine.InlineLayout Is Nothing Then
                Return layout.ClampTextIndex(currentTextIndex)
            End If

            ' An X beyond the target row's text is passed to GetIndexFromX unchanged, and
            ' ToGlobalIndex then clamps the local result into that row's range.
            Dim xPx As Single = If(preferredX.HasValue, preferredX.Value, layout.GetCaretPoint(currentTextIndex).X)
            Dim localIndex As Integer = targetLine.InlineLayout.GetIndexFromX(xPx)
            Return targetLine.ToGlobalIndex(localIndex)
        End Function
    End Class
End Namespace
