' Provides SkiaSharp font metrics and text widths for one paint. ResolveFontMetrics builds a
' temporary SKFont from the paint's typeface and size, using the default typeface and 13 px as
' fallbacks. ResolveLineHeight, ResolveBaseline and ResolveCenteredBaselineY derive layout values
' from those metrics, and the measurement gateway relies on them for paragraph height and
' baseline. Measure combines a shaped width with the metrics into a Facts value. Exceptions are
' handed to DRAVOLIOExceptionSilencer and replaced by zero widths or zeroed metrics, which the
' line-height fallbacks then absorb.
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace TextRendering

    ''' <summary>
    ''' Singular source of truth for SkiaSharp text metrics used by DRAVOLIO text services.
    ''' Consumers query this facade instead of touching SKPaint/SKFont metric APIs.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMetrics

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Width, height and baseline are clamped to at least 0. Ascent, descent and leading are
        ''' only made finite, because Skia reports ascent as negative (above the baseline).
        ''' </summary>
        Friend NotInheritable Class Facts

            Friend ReadOnly Property Width As Single
            Friend ReadOnly Property Height As Single
            Friend ReadOnly Property Baseline As Single
            Friend ReadOnly Property Ascent As Single
            Friend ReadOnly Property Descent As Single
            Friend ReadOnly Property Leading As Single

            Friend Sub New(width As Single,
                           height As Single,
                           baseline As Single,
                           ascent As Single,
                           descent As Single,
                           leading As Single)
                Me.Width = SanitizeNonNegative(width)
                Me.Height = SanitizeNonNegative(height)
                Me.Baseline = SanitizeNonNegative(baseline)
                Me.Ascent = SanitizeFinite(ascent)
                Me.Descent = SanitizeFinite(descent)
                Me.Leading = SanitizeFinite(leading)
            End Sub

        End Class

        Friend Shared Function Measure(text As String,
                                       paint As SKPaint) As Facts
            ' For empty text or no paint the width is 0, but height and baseline still come from
            ' the metrics (default typeface at 13 px without a paint), so an empty line still
            ' reserves a line's height.
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
                Dim emptyMetrics As SKFontMetrics = ResolveFontMetrics(paint)
                Dim emptyLineHeight As Single = ResolveLineHeight(emptyMetrics, paint)
                Return New Facts(0.0F,
                                 emptyLineHeight,
                                 ResolveBaseline(emptyMetrics),
                                 emptyMetrics.Ascent,
                                 emptyMetrics.Descent,
                                 emptyMetrics.Leading)
            End If

            Dim metrics As SKFontMetrics = ResolveFontMetrics(paint)
            ' Width comes from shaped measurement, unlike MeasureSimpleTextWidth, which uses plain
            ' SKPaint.MeasureText.
            Dim width As Single = DRAVOLIOShapedText.MeasureWidth(text, paint)
            Dim lineHeight As Single = ResolveLineHeight(metrics, paint)
            Dim baseline As Single = ResolveBaseline(metrics)

            Return New Facts(width,
                             lineHeight,
                             baseline,
                             metrics.Ascent,
                             metrics.Descent,
                             metrics.Leading)
        End Function

        ''' <summary>
        ''' Unshaped width using the paint's typeface, or the default one, at its text size; any
        ''' exception is reported and yields 0.
        ''' </summary>
        Friend Shared Function MeasureSimpleTextWidth(text As String,
                                                      paint As SKPaint) As Single
            If String.IsNullOrEmpty(text) OrElse paint Is Nothing Then
                Return 0.0F
            End If

            Try
                Dim resolvedTypeface As SKTypeface = If(paint.Typeface, SKTypeface.Default)
                Return MeasureSimpleTextWidth(text, resolvedTypeface, paint.TextSize)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                    ex,
                    Nothing,
                    NameOf(MeasureSimpleTextWidth))
                Return 0.0F
            End Try
        End Function

        Friend Shared Function MeasureSimpleTextWidth(text As String,
                                                      typeface As SKTypeface,
                                                      textSize As Single) As Single
            If String.IsNullOrEmpty(text) Then
                Return 0.0F
            End If

            Try
                Dim resolvedTypeface As SKTypeface = If(typeface, SKTypeface.Default)
                ' A non-finite or non-positive text size falls back to 13 px, as in
                ' ResolveFontMetrics.
                Dim resolvedTextSize As Single = textSize
                If Single.IsNaN(resolvedTextSize) OrElse
                   Single.IsInfinity(resolvedTextSize) OrElse
                   resolvedTextSize <= 0.0F Then
                    resolvedTextSize = 13.0F
                End If

                ' A temporary paint is built and disposed for each call, so the caller's paint is
                ' never modified here.
                Using font As New SKPaint() With {.Typeface = resolvedTypeface, .TextSize = resolvedTextSize}
                    Return SanitizeNonNegative(font.MeasureText(text))
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                    ex,
                    Nothing,
                    NameOf(MeasureSimpleTextWidth))
                Return 0.0F
            End Try
        End Function

        ''' <summary>
        ''' On an exception this returns Nothing, which is a zeroed metrics structure;
        ''' ResolveLineHeight then reaches its text-size or 16 px fallback, and the baseline becomes
        ''' 0.
        ''' </summary>
        Friend Shared Function ResolveFontMetrics(paint As SKPaint) As SKFontMetrics
            Try
                Dim typeface As SKTypeface = Nothing
                If paint IsNot Nothing Then
                    typeface = paint.Typeface
                End If

                If typeface Is Nothing Then
                    typeface = SKTypeface.Default
                End If

                Dim textSize As Single = If(paint Is Nothing, 13.0F, paint.TextSize)
                If Single.IsNaN(textSize) OrElse
                   Single.IsInfinity(textSize) OrElse
                   textSize <= 0.0F Then
                    textSize = 13.0F
                End If

                Using font As New SKFont(typeface, textSize)
                    Return font.Metrics
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(
                    ex,
                    Nothing,
                    NameOf(ResolveFontMetrics))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Uses the first value above 1 px from this chain: descent minus ascent (ascent -10 and
        ''' descent 3 give 13), then the same plus leading, then 1.25 times the text size, then 16.
        ''' </summary>
        Friend Shared Function ResolveLineHeight(metrics As SKFontMetrics,
                                                 paint As SKPaint) As Single
            Dim lineHeight As Single = SanitizeNonNegative(metrics.Descent - metrics.Ascent)
            If lineHeight <= 1.0F Then
                lineHeight = SanitizeNonNegative(metrics.Descent - metrics.Ascent + metrics.Leading)
            End If

            If lineHeight <= 1.0F AndAlso paint IsNot Nothing Then
                lineHeight = SanitizeNonNegative(paint.TextSize * 1.25F)
            End If

            If lineHeight <= 1.0F Then
                lineHeight = 16.0F
            End If

            Return lineHeight
        End Function

        ''' <summary>
        ''' Negating the negative ascent gives the distance from the line top to the baseline; an
        ''' ascent of -11 gives 11.
        ''' </summary>
        Friend Shared Function ResolveBaseline(metrics As SKFontMetrics) As Single
            Return SanitizeNonNegative(-metrics.Ascent)
        End Function

        ''' <summary>
        ''' Baseline Y that centres the glyph box vertically; half of ascent plus descent is the box
        ''' centre relative to the baseline. With MidY 50, ascent -10 and descent 4, the result is
        ''' 53. Empty bounds give 0, and no paint gives MidY.
        ''' </summary>
        Friend Shared Function ResolveCenteredBaselineY(bounds As SKRect,
                                                        paint As SKPaint) As Single
            If bounds.IsEmpty Then
                Return 0.0F
            End If

            If paint Is Nothing Then
                Return bounds.MidY
            End If

            Dim metrics As SKFontMetrics = ResolveFontMetrics(paint)
            Return bounds.MidY - (metrics.Ascent + metrics.Descent) / 2.0F
        End Function

        Private Shared Function SanitizeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Signed metrics keep their sign; only NaN and infinity are replaced with 0.
        ''' </summary>
        Private Shared Function SanitizeFinite(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

End Namespace
