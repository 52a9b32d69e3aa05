Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace TextInput
    ''' <summary>
    ''' Draws multiline text from a snapshot's paragraph layout: per visible line the selection
    ''' part and the text (with optional syntax colour runs), then the caret on its line.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMultilineRenderer

        ''' <summary>
        ''' Plain multiline draw with no spans and no font profile.
        ''' </summary>
        Friend Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snapshot As DRAVOLIOTextInputLayoutSnapshot,
                                    th As IMASInputTheme,
                                    caretVisible As Boolean)
            DrawParagraph(canvas, snapshot, th, caretVisible, Nothing, Nothing)
        End Sub

        Friend Shared Sub DrawParagraph(canvas As SKCanvas,
                                        snapshot As DRAVOLIOTextInputLayoutSnapshot,
                                        th As IMASInputTheme,
                                        caretVisible As Boolean,
                                        spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan),
                                        fontProfile As DRAVOLIOTextInputFontProfile)
            ' Needs the paragraph layout; the snapshot's single-line layout is not used here.
            If canvas Is Nothing OrElse snapshot Is Nothing OrElse snapshot.Paint Is Nothing OrElse snapshot.ParagraphLayout Is Nothing Then Return
            Dim paint As SKPaint = snapshot.Paint
            Dim layout As DRAVOLIOTextParagraphLayout = snapshot.ParagraphLayout
            Dim content As SKRect = snapshot.ContentRect
            ' Exclusive end of the selection in whole-text indices, computed once for all lines.
            Dim selectionEnd As Integer = snapshot.SelectionStart + snapshot.SelectionLength

            For Each line As DRAVOLIOTextWrappedLine In layout.Lines
                If line Is Nothing OrElse line.InlineLayout Is Nothing Then Continue For
                ' Lines wholly above or below the content are skipped.
                If line.Bounds.Bottom < content.Top OrElse line.Bounds.Top > content.Bottom Then Continue For

                ' The selection is intersected with the line's range [StartIndex,
                ' EndIndexExclusive) and made line-local. For example, a selection from 5 to 20 on
                ' a line from 12 to 30 gives start 12 and finish 20, so local 0 to 8. The
                ' highlight spans the full line bounds, not the text band.
                If snapshot.SelectionLength > 0 Then
                    Dim start As Integer = Math.Max(snapshot.SelectionStart, line.StartIndex)
                    Dim finish As Integer = Math.Min(selectionEnd, line.EndIndexExclusive)
                    If finish > start Then
                        DRAVOLIOTextInputRenderer.DrawSelection(canvas, line.InlineLayout, start - line.StartIndex, finish - line.StartIndex,
                                                                line.Bounds.Top, line.Bounds.Bottom, th, paint)
                    End If
                End If
                ' The line's StartIndex is the offset that maps whole-text span indices onto this
                ' line.
                DRAVOLIOTextInputRenderer.DrawLineText(canvas, line.InlineLayout, line.StartIndex, paint, spans, fontProfile)
            Next

            ' The caret is drawn after every line so no line's text covers it. Its line is found
            ' by text index and is not checked against the content rect.
            If caretVisible Then
                Dim caretLine As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(snapshot.CaretIndex)
                If caretLine IsNot Nothing AndAlso caretLine.InlineLayout IsNot Nothing Then
                    ' ToLocalIndex turns the whole-text caret index into an index within that
                    ' line's layout.
                    Dim x As Single = caretLine.InlineLayout.GetCaretX(caretLine.ToLocalIndex(snapshot.CaretIndex))
                    ' Unlike the selection, the caret height comes from the text band of its line.
                    DRAVOLIOTextInputRenderer.DrawCaret(canvas, x,
                                                        DRAVOLIOTextInputRenderer.ResolveTextTop(caretLine.InlineLayout, paint),
                                                        DRAVOLIOTextInputRenderer.ResolveTextBottom(caretLine.InlineLayout, paint),
                                                        paint)
                End If
            End If
        End Sub
    End Class
End Namespace
