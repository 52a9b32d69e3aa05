Imports SkiaSharp

Namespace TextInput
    ''' <summary>
    ''' Vertical scrolling of multiline text: keeps the caret's line inside the content and the
    ''' offset between 0 and the overflow of the laid-out text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMultilineViewport

        ''' <summary>
        ''' The offset that shows the caret's whole line. The layout's line bounds already include
        ''' the current offset.
        ''' </summary>
        Friend Function EnsureCaretVisible(contentR As SKRect,
                                           layout As DRAVOLIOTextParagraphLayout,
                                           caretIndex As Integer,
                                           verticalScrollOffsetPx As Single) As Single
            If layout Is Nothing Then Return NormalizeOffset(verticalScrollOffsetPx)
            Dim offset As Single = NormalizeOffset(verticalScrollOffsetPx)
            Dim line As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(caretIndex)
            If line IsNot Nothing Then
                If line.Bounds.Top < contentR.Top Then
                    offset -= contentR.Top - line.Bounds.Top
                ElseIf line.Bounds.Bottom > contentR.Bottom Then
                    offset += line.Bounds.Bottom - contentR.Bottom
                End If
            End If
            Return EnsureScrollInRange(contentR, layout, offset)
        End Function

        Friend Function EnsureScrollInRange(contentR As SKRect,
                                            layout As DRAVOLIOTextParagraphLayout,
                                            verticalScrollOffsetPx As Single) As Single
            Dim offset As Single = NormalizeOffset(verticalScrollOffsetPx)
            If layout Is Nothing Then Return offset
            Dim maxScroll As Single = Math.Max(0.0F, layout.TotalHeight - contentR.Height)
            Return Math.Max(0.0F, Math.Min(maxScroll, offset))
        End Function

        Private Shared Function NormalizeOffset(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function
    End Class
End Namespace
