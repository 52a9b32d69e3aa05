Imports SkiaSharp

Namespace TextInput
    ''' <summary>
    ''' Geometry of a text box: the inline layout of single-line text, the paragraph layout of
    ''' multiline text, hit testing, caret positions and the horizontal scroll that keeps the caret
    ''' in view. Holds no state; every answer comes from its arguments.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutEngine
        ''' <summary>
        ''' Room kept for the caret past the end of the text when scrolling.
        ''' </summary>
        Private Const CaretAllowancePx As Single = 1.0F

        ''' <summary>
        ''' Crisp rendering defaults to on for all the single-line helpers here.
        ''' </summary>
        Friend Function BuildInlineLayout(contentR As SKRect,
                                          paint As SKPaint,
                                          scrollOffsetPx As Single,
                                          isRtl As Boolean,
                                          displayText As String,
                                          Optional crispRendering As Boolean = True) As DRAVOLIOTextInlineLayout
            Return DRAVOLIOTextInlineLayout.Create(contentR, paint, scrollOffsetPx, displayText, isRtl, crispRendering)
        End Function

        Friend Function BuildParagraphLayout(contentR As SKRect,
                                             paint As SKPaint,
                                             displayText As String,
                                             wordWrap As Boolean,
                                             verticalScrollOffsetPx As Single,
                                             horizontalScrollOffsetPx As Single,
                                             normalizeLineEndings As Boolean,
                                             crispRendering As Boolean,
                                             caretIndex As Integer) As DRAVOLIOTextParagraphLayout
            ' The document and the layout are rebuilt from scratch on every call; nothing is kept
            ' between calls.
            Dim document As DRAVOLIOTextMultilineDocument = DRAVOLIOTextMultilineDocument.FromText(displayText, normalizeLineEndings)
            Return DRAVOLIOTextParagraphLayout.Create(document, contentR, paint, verticalScrollOffsetPx, wordWrap,
                                                      horizontalScrollOffsetPx, crispRendering, caretIndex)
        End Function

        Friend Function GetCaretX(contentR As SKRect,
                                  paint As SKPaint,
                                  scrollOffsetPx As Single,
                                  caretIndex As Integer,
                                  isRtl As Boolean,
                                  displayText As String,
                                  Optional crispRendering As Boolean = True) As Single
            ' A full inline layout, measuring and shaping the whole text, is built just to read
            ' one caret x, so each call costs a complete layout. The layout clamps the index into
            ' the text.
            Return BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, displayText, crispRendering).GetCaretX(caretIndex)
        End Function

        Friend Function GetCaretXForIndex(contentR As SKRect,
                                          paint As SKPaint,
                                          scrollOffsetPx As Single,
                                          index As Integer,
                                          isRtl As Boolean,
                                          displayText As String,
                                          Optional crispRendering As Boolean = True) As Single
            ' Same result as GetCaretX with the same argument order.
            Return GetCaretX(contentR, paint, scrollOffsetPx, index, isRtl, displayText, crispRendering)
        End Function

        Friend Function GetIndexFromPoint(contentR As SKRect,
                                          paint As SKPaint,
                                          scrollOffsetPx As Single,
                                          ptPx As SKPoint,
                                          isRtl As Boolean,
                                          displayText As String,
                                          Optional crispRendering As Boolean = True) As Integer
            ' Only the point's X is used; single-line hit testing ignores Y and returns the
            ' nearest caret stop, never one inside a surrogate pair.
            Return BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, displayText, crispRendering).GetIndexFromX(ptPx.X)
        End Function

        Friend Function GetMultilineIndexFromPoint(contentR As SKRect,
                                                   paint As SKPaint,
                                                   ptPx As SKPoint,
                                                   displayText As String,
                                                   wordWrap As Boolean,
                                                   verticalScrollOffsetPx As Single,
                                                   horizontalScrollOffsetPx As Single,
                                                   Optional crispRendering As Boolean = True) As Integer
            ' Line endings are always normalized here, and caret index -1 is passed, so the
            ' hit-test layout is built with no caret position.
            Dim layout As DRAVOLIOTextParagraphLayout = BuildParagraphLayout(contentR, paint, displayText, wordWrap,
                                                                             verticalScrollOffsetPx, horizontalScrollOffsetPx,
                                                                             True, crispRendering, -1)
            Return layout.GetIndexFromPoint(ptPx)
        End Function

        ''' <summary>
        ''' The scroll offset that brings the caret inside the content: unchanged when it is
        ''' already visible, otherwise moved just far enough, then kept in range.
        ''' </summary>
        Friend Function EnsureCaretVisible(contentR As SKRect,
                                           paint As SKPaint,
                                           scrollOffsetPx As Single,
                                           caretIndex As Integer,
                                           isRtl As Boolean,
                                           displayText As String,
                                           Optional crispRendering As Boolean = True) As Single
            Dim offset As Single = scrollOffsetPx
            ' The caret is measured at the current offset, so caretX is already its on-screen x
            ' and can be compared with the content edges directly.
            Dim caretX As Single = GetCaretX(contentR, paint, offset, caretIndex, isRtl, displayText, crispRendering)
            ' Scrolling moves left-to-right text left and right-to-left text right.
            Dim sign As Single = If(isRtl, -1.0F, 1.0F)
            ' LTR example: with Left 10, Right 110 and the caret at 125, caretX is past 109, so
            ' the offset grows by 16 and the caret lands at 109. RTL example: with the caret at 5,
            ' the offset grows by 5 (sign -1), which moves the text right so the caret lands at
            ' 10.
            If caretX < contentR.Left Then
                offset -= sign * (contentR.Left - caretX)
            ElseIf caretX > contentR.Right - CaretAllowancePx Then
                offset += sign * (caretX - (contentR.Right - CaretAllowancePx))
            End If
            ' Moving the offset can overshoot the valid range, for example below 0 near the start
            ' of the text, so the result is always clamped.
            Return EnsureScrollInRange(contentR, paint, offset, isRtl, displayText)
        End Function

        ''' <summary>
        ''' Clamps the offset between 0 and the width by which the text (plus caret room) overflows
        ''' the content.
        ''' </summary>
        Friend Function EnsureScrollInRange(contentR As SKRect,
                                            paint As SKPaint,
                                            scrollOffsetPx As Single,
                                            isRtl As Boolean,
                                            displayText As String) As Single
            ' Non-finite offsets reset to 0, the same way the inline layout treats them.
            If Single.IsNaN(scrollOffsetPx) OrElse Single.IsInfinity(scrollOffsetPx) Then Return 0.0F
            Dim width As Single = If(paint Is Nothing, 0.0F, TextRendering.DRAVOLIOShapedText.MeasureWidth(If(displayText, String.Empty), paint))
            ' Example: text 250 wide in content 100 wide gives a maximum of 250 + 1 - 100 = 151.
            ' Text that fits inside the content gives 0, so it never scrolls.
            Dim maxScroll As Single = Math.Max(0.0F, width + CaretAllowancePx - contentR.Width)
            ' The same bounds apply to both directions because the offset measures how far the
            ' text is shifted toward its hidden part; isRtl does not change the range.
            Return Math.Max(0.0F, Math.Min(maxScroll, scrollOffsetPx))
        End Function
    End Class
End Namespace
