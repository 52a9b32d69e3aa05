' Draws a dialog title with a faint emboss, with a divider beneath it that fades out at both ends;
' a second method draws a plain solid divider. One stroke paint is created in the constructor and
' reused by both draw methods, which change its width, color and shader on each call. Dispose
' releases that paint, and every draw call after it returns without drawing.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values

Namespace Rendering

Friend NotInheritable Class TitleSeparator
    Implements IDisposable

    ''' <summary>
    ''' Each draw sets StrokeWidth, then either Shader or Color, before drawing. The title path
    ''' clears its shader afterwards.
    ''' </summary>
    Private ReadOnly _stroke As SKPaint
    Private _disposed As Boolean

    Public Sub New()
        _stroke = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round
        }
    End Sub

    Friend Sub DrawTitleWithSeparator(ByVal canvas As SKCanvas,
                                      ByVal ctx As DRAVOLIOThemeContext,
                                      ByVal bounds As SKRect,
                                      ByVal dpi As Single,
                                      ByVal titleText As String,
                                      ByVal textColor As SKColor,
                                      ByVal dividerColor As SKColor,
                                      Optional ByVal drawDivider As Boolean = True)

        ' Bounds of 1 pixel or less in either direction are skipped, as are null inputs and a
        ' disposed instance.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)

        ' An empty title is replaced by a single space so that fitting, measuring and drawing
        ' always get a non-empty string; the same rule applies after FitTitleText.
        Dim text As String = DRAVOLIOTitleTypographyPolicy.NormalizeTitleText(titleText)
        If text.Length = 0 Then
            text = " "
        End If

        ' The title paint is owned here and disposed when the block ends. If it can't be resolved,
        ' nothing is drawn.
        Using paint As SKPaint = DRAVOLIOTitleTypographyPolicy.ResolveTitlePaint(ctx, textColor)
            If paint Is Nothing Then
                Return
            End If

            ' For any positive dpi the larger term wins, so the inset is 18·dpi. Each side
            ' reserves the inset plus the 14·dpi gap, so at dpi 1 a 400 pixel wide bounds leaves
            ' 400 − 32 − 32 = 336 for the title.
            Dim sideInset As Single = Math.Max(12.0F * dpi, 18.0F * dpi)
            Dim lineLeft As Single = bounds.Left + sideInset
            Dim gap As Single = 14.0F * dpi
            Dim reserveLeft As Single = sideInset + gap
            Dim reserveRight As Single = sideInset + gap
            Dim maxWidth As Single = Math.Max(1.0F, bounds.Width - reserveLeft - reserveRight)

            text = DRAVOLIOTitleTypographyPolicy.FitTitleText(text, maxWidth, paint)
            If text.Length = 0 Then
                text = " "
            End If

            Dim textWidth As Single = DRAVOLIOShapedText.MeasureWidth(text, paint)
            Dim isRtl As Boolean = DRAVOLIOTitleTypographyPolicy.ResolveTextIsRtl(text)
            Dim textX As Single = DRAVOLIOTitleTypographyPolicy.ResolveTitleTextX(bounds, textWidth, reserveLeft, reserveRight, isRtl)
            Dim baselineY As Single = DRAVOLIOTitleTypographyPolicy.ResolveBaselineY(ctx, bounds, paint)

            ' A lighter copy is drawn above, a darker copy below, and the real text on top. The
            ' paint's color is restored before the final pass so that it uses the resolved title
            ' color.
            Dim embossAlpha As Byte = DeriveEmbossAlpha(dividerColor, textColor)
            If embossAlpha > 0 Then
                Dim embossOffset As Single = Math.Max(0.75F * dpi, 0.75F)
                Dim highlight As SKColor = ColorMath.WithAlpha(ColorMath.Mix(textColor, SKColors.White, 0.25F), embossAlpha)
                Dim shadow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.Black, textColor, 0.2F), embossAlpha)
                Dim originalColor As SKColor = paint.Color

                paint.Color = highlight
                DRAVOLIOShapedText.Draw(canvas, text, textX, baselineY - embossOffset, paint)
                paint.Color = shadow
                DRAVOLIOShapedText.Draw(canvas, text, textX, baselineY + embossOffset, paint)
                paint.Color = originalColor
            End If

            DRAVOLIOShapedText.Draw(canvas, text, textX, baselineY, paint)

            If Not drawDivider Then
                Return
            End If

            Dim strokeWidth As Single = Math.Max(1.75F * dpi, 2.0F)
            ' Example at dpi 1, baselineY 30.3, bounds.Bottom 60: min(43.3, 58) = 43.3, doubled to
            ' 86.6, rounded to 87 and halved to 43.5, then half the 2 pixel stroke gives 44.5. The
            ' half-pixel snap and the bottom clamp keep the line on a pixel boundary and inside
            ' the bounds.
            Dim lineY As Single = CSng(Math.Round(CDbl(Math.Min(baselineY + Math.Max(13.0F * dpi, 13.0F), bounds.Bottom - Math.Max(2.0F * dpi, 2.0F)) * 2.0F)) / 2.0R) + 0.5F * strokeWidth

            Dim lineColor As SKColor = dividerColor
            Dim alpha As Integer = lineColor.Alpha
            ' A fully transparent divider color still produces a visible line at alpha 85.
            If alpha = 0 Then
                alpha = 85
            End If
            alpha = Math.Max(0, Math.Min(255, alpha))

            _stroke.StrokeWidth = strokeWidth

            Dim x0 As Single = lineLeft
            Dim x1 As Single = bounds.Right - sideInset
            ' Too short a span, under 6·dpi, draws no divider at all.
            If x1 <= x0 + 6.0F * dpi Then
                Return
            End If

            ' At dpi 1 with span 364, fade stays 18, and 18/364 ≈ 0.05 is raised to the 0.08
            ' floor. With span 30, 30 ≤ 39.6, so fade becomes 6.6 and the stop is 0.22. The 0.28
            ' cap keeps a solid middle between the two fades.
            Dim fade As Single = Math.Max(18.0F * dpi, 18.0F)
            Dim span As Single = x1 - x0
            If span <= fade * 2.2F Then
                fade = span * 0.22F
            End If

            Dim fadeStop As Single = Math.Max(0.08F, Math.Min(0.28F, fade / Math.Max(1.0F, span)))
            Dim clearColor As SKColor = ColorMath.WithAlpha(lineColor, 0.0F)
            Dim solidColor As SKColor = ColorMath.WithAlpha(lineColor, CByte(alpha))

            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(x0, lineY),
                New SKPoint(x1, lineY),
                New SKColor() {clearColor, solidColor, solidColor, clearColor},
                New Single() {0.0F, fadeStop, 1.0F - fadeStop, 1.0F},
                SKShaderTileMode.Clamp)

                _stroke.Shader = shader
                canvas.DrawLine(x0, lineY, x1, lineY, _stroke)
                ' The shader is detached before the Using block disposes it, so the reused stroke
                ' never holds a disposed shader.
                _stroke.Shader = Nothing
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Draws a solid, unfaded line across the full width at the vertical middle of bounds. It sets
    ''' Color instead of a shader and does not check the height of bounds.
    ''' </summary>
    Friend Sub DrawSeparator(ByVal canvas As SKCanvas,
                             ByVal bounds As SKRect,
                             ByVal dpi As Single,
                             ByVal dividerColor As SKColor)

        If _disposed OrElse canvas Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)

        Dim strokeWidth As Single = Math.Max(1.75F * dpi, 2.0F)
        Dim midY As Single = bounds.MidY

        _stroke.StrokeWidth = strokeWidth
        _stroke.Color = dividerColor
        canvas.DrawLine(bounds.Left, midY, bounds.Right, midY, _stroke)

    End Sub

    ''' <summary>
    ''' Uses the divider's alpha, or the text's alpha if the divider is transparent; a result of 0
    ''' means no emboss. Otherwise the alpha is scaled by 0.42 and clamped to 12–44, so 255 gives
    ''' 44, 85 gives 36 and 20 gives 12.
    ''' </summary>
    Private Shared Function DeriveEmbossAlpha(ByVal divider As SKColor, ByVal text As SKColor) As Byte
        Dim alpha As Integer = divider.Alpha
        If alpha <= 0 Then
            alpha = text.Alpha
        End If

        If alpha <= 0 Then
            Return 0
        End If

        alpha = CInt(alpha * 0.42F)
        alpha = Math.Max(12, Math.Min(44, alpha))
        Return CByte(alpha)
    End Function

    ''' <summary>
    ''' A second call returns at once. After the first call, both draw methods return without
    ''' drawing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        _disposed = True
        _stroke.Dispose()
    End Sub

End Class

End Namespace
