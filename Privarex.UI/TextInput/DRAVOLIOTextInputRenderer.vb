Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering

Namespace TextInput
    ''' <summary>
    ''' Draws single-line text from a layout snapshot: selection highlight, text, optional syntax
    ''' colour runs, then the caret. The shared helpers also serve the other text renderers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputRenderer

        ''' <summary>
        ''' Plain draw with no spans and no font profile, so only the selection, the text in the
        ''' base paint and the caret appear.
        ''' </summary>
        Friend Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snapshot As DRAVOLIOTextInputLayoutSnapshot,
                                    th As IMASInputTheme,
                                    caretVisible As Boolean)
            DrawSingleLine(canvas, snapshot, th, caretVisible, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' spans (Nothing for plain text) recolour ranges of the text over the plain draw.
        ''' </summary>
        Friend Shared Sub DrawSingleLine(canvas As SKCanvas,
                                         snapshot As DRAVOLIOTextInputLayoutSnapshot,
                                         th As IMASInputTheme,
                                         caretVisible As Boolean,
                                         spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan),
                                         fontProfile As DRAVOLIOTextInputFontProfile)
            ' Any missing piece ends the draw quietly, so a snapshot without a paint or inline
            ' layout produces nothing.
            If canvas Is Nothing OrElse snapshot Is Nothing OrElse snapshot.Paint Is Nothing OrElse snapshot.InlineLayout Is Nothing Then Return
            Dim paint As SKPaint = snapshot.Paint
            Dim inline As DRAVOLIOTextInlineLayout = snapshot.InlineLayout
            ' Skia ascent is negative, so the band runs from baseline plus ascent to baseline plus
            ' descent, clamped to the layout bounds; for example baseline 20, ascent -12, descent
            ' 4 and bounds 0 to 30 give top 8 and bottom 24. The selection and the caret share
            ' this band.
            Dim top As Single = ResolveTextTop(inline, paint)
            Dim bottom As Single = ResolveTextBottom(inline, paint)

            ' The order matters: the highlight goes down first so the text paints over it, and the
            ' caret comes last so nothing covers it.
            If snapshot.SelectionLength > 0 Then
                DrawSelection(canvas, inline, snapshot.SelectionStart, snapshot.SelectionStart + snapshot.SelectionLength, top, bottom, th, paint)
            End If
            ' Offset 0 because a single line starts at text index 0, so whole-text span indices
            ' are already line-local.
            DrawLineText(canvas, inline, 0, paint, spans, fontProfile)
            If caretVisible Then DrawCaret(canvas, inline.GetCaretX(snapshot.CaretIndex), top, bottom, paint)
        End Sub

        ''' <summary>
        ''' Draws a line's text, then each span of it (spans use whole-text indices; textOffset is
        ''' where the line starts) again in the span's colour, clipped to the span's characters.
        ''' </summary>
        Friend Shared Sub DrawLineText(canvas As SKCanvas,
                                       inline As DRAVOLIOTextInlineLayout,
                                       textOffset As Integer,
                                       paint As SKPaint,
                                       spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan),
                                       fontProfile As DRAVOLIOTextInputFontProfile)
            ' Empty text draws nothing, and its spans are skipped as well.
            If String.IsNullOrEmpty(inline.Text) Then Return
            ' The plain pass paints every character; each span then overpaints only its own
            ' characters.
            DRAVOLIOShapedText.Draw(canvas, inline.Text, inline.TextX, inline.BaselineY, paint)
            If spans Is Nothing Then Return

            For Each span As DRAVOLIOTextSyntaxSpan In spans
                If span Is Nothing OrElse span.Length <= 0 Then Continue For
                ' Span indices are made line-local and clamped to the line. For example, a line
                ' starting at 10 with 8 characters and a span with Start 6 and Length 8 give start
                ' max(0, -4) = 0 and finish min(8, 4) = 4. A span wholly outside the line ends
                ' with finish <= start and is skipped.
                Dim start As Integer = Math.Max(0, span.Start - textOffset)
                Dim finish As Integer = Math.Min(inline.Text.Length, span.Start + span.Length - textOffset)
                If finish <= start Then Continue For

                ' The rects take the full height of the layout bounds, so the clip limits the
                ' recolour only horizontally and glyph tops and bottoms are not cut.
                Dim rects As List(Of SKRect) = inline.GetRangeRects(start, finish, inline.Bounds.Top, inline.Bounds.Bottom)
                If rects.Count = 0 Then Continue For
                ' The paint is cloned so the span's colour and font changes stay off the shared
                ' paint, which later spans and the caret still use.
                Using clip As New SKPath(), spanPaint As SKPaint = paint.Clone()
                    For Each rect As SKRect In rects
                        clip.AddRect(rect)
                    Next
                    spanPaint.Color = span.Color
                    If fontProfile IsNot Nothing Then fontProfile.ApplyToPaint(spanPaint, inline.Text.Substring(start, finish - start))
                    ' The whole line is drawn again at the same origin so glyph positions match
                    ' the plain pass, and the clip exposes only the span. RestoreToCount in
                    ' Finally removes the clip before the next span, even if drawing throws.
                    Dim save As Integer = canvas.Save()
                    Try
                        canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                        DRAVOLIOShapedText.Draw(canvas, inline.Text, inline.TextX, inline.BaselineY, spanPaint)
                    Finally
                        canvas.RestoreToCount(save)
                    End Try
                End Using
            Next
        End Sub

        ''' <summary>
        ''' start and finish are indices local to this inline layout; top and bottom set the
        ''' highlight height. Each range rect gets its own unantialiased fill.
        ''' </summary>
        Friend Shared Sub DrawSelection(canvas As SKCanvas,
                                        inline As DRAVOLIOTextInlineLayout,
                                        start As Integer,
                                        finish As Integer,
                                        top As Single,
                                        bottom As Single,
                                        th As IMASInputTheme,
                                        paint As SKPaint)
            Dim rects As List(Of SKRect) = inline.GetRangeRects(start, finish, top, bottom)
            ' An empty range returns before any paint is allocated.
            If rects.Count = 0 Then Return
            Using fill As New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill, .Color = ResolveSelectionColor(th, paint)}
                For Each rect As SKRect In rects
                    canvas.DrawRect(rect, fill)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' A vertical bar in the text colour, about 1 px per 16 px of text size.
        ''' </summary>
        Friend Shared Sub DrawCaret(canvas As SKCanvas, x As Single, top As Single, bottom As Single, paint As SKPaint)
            ' Banker's rounding applies: TextSize 24 gives 1.5, which rounds to 2; TextSize 40
            ' gives 2.5, which rounds to 2; TextSize 8 gives 0.5, which rounds to 0 and is raised
            ' to 1.
            Dim width As Single = Math.Max(1.0F, CSng(Math.Round(paint.TextSize / 16.0F)))
            ' The caret takes the text paint's colour.
            Using fill As New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill, .Color = paint.Color}
                canvas.DrawRect(New SKRect(x, top, x + width, bottom), fill)
            End Using
        End Sub

        ''' <summary>
        ''' The theme's focus colour, translucent; without a theme, the text colour translucent.
        ''' </summary>
        Friend Shared Function ResolveSelectionColor(th As IMASInputTheme, paint As SKPaint) As SKColor
            ' The theme colour is used only when a Border is present. Only the alpha is replaced,
            ' so the RGB of the focus or text colour is kept.
            If th IsNot Nothing AndAlso th.Border IsNot Nothing Then Return th.Border.FocusBase.WithAlpha(72)
            Return paint.Color.WithAlpha(56)
        End Function

        ''' <summary>
        ''' The clamp keeps the highlight and caret inside the layout bounds even when the font's
        ''' ascent reaches above them.
        ''' </summary>
        Friend Shared Function ResolveTextTop(inline As DRAVOLIOTextInlineLayout, paint As SKPaint) As Single
            Dim metrics As SKFontMetrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
            Return Math.Max(inline.Bounds.Top, inline.BaselineY + metrics.Ascent)
        End Function

        ''' <summary>
        ''' Same clamp at the bottom, using the descent.
        ''' </summary>
        Friend Shared Function ResolveTextBottom(inline As DRAVOLIOTextInlineLayout, paint As SKPaint) As Single
            Dim metrics As SKFontMetrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
            Return Math.Min(inline.Bounds.Bottom, inline.BaselineY + metrics.Descent)
        End Function
    End Class
End Namespace
