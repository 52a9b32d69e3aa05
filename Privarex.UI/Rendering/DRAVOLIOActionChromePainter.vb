' Paints layered SkiaSharp chrome for action surfaces and for bars. DrawActionChrome builds one
' rounded-rect path and stacks up to six fills on it in a fixed order, then adds an outer and an
' inner border. MorphActionChromeSpecByState can adjust a spec for hover, pressed or focused
' before it is drawn. DrawBarChromeFx draws specular and sheen bands inside a rounded clip, then a
' blurred contact shadow and two thin strokes. One path and three paints are reused across calls,
' and each paint is reset through its Prepare method before every draw; after Dispose both draw
' methods return without drawing.
Imports System
Imports Privarex.UI.Values
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Rendering

    Friend NotInheritable Class DRAVOLIOActionChromePainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose; both draw methods check it first, so the reused path and paints are
        ''' never touched after they are released.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Cleared and rebuilt at the start of each DrawActionChrome call; the fill layers drawn as
        ''' paths all use it, so they share one outline.
        ''' </summary>
        Private ReadOnly _roundRectPath As New SKPath()
        Private ReadOnly _fillPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _strokePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round
        }
        ''' <summary>
        ''' Used only for the specular and sheen bands in DrawBarChromeFx, separate from the fill
        ''' paint used by DrawActionChrome.
        ''' </summary>
        Private ReadOnly _effectPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            ' The flag is set before releasing, so a repeated Dispose call returns early instead
            ' of disposing the resources a second time.
            _disposed = True
            SafeDispose(_roundRectPath)
            SafeDispose(_fillPaint)
            SafeDispose(_strokePaint)
            SafeDispose(_effectPaint)
        End Sub

        ''' <summary>
        ''' A zero alpha in BodyGlow, MaterialWash, TopSheen, InnerHighlight or InnerShade skips
        ''' that layer. Most layers scale the color's own alpha down rather than using it as given.
        ''' </summary>
        Friend Structure DRAVOLIOActionChromeSpec
            Friend FillTop As SKColor
            Friend FillBottom As SKColor
            Friend BorderOuter As SKColor
            Friend BorderInner As SKColor
            Friend InnerHighlight As SKColor
            Friend InnerShade As SKColor
            Friend MaterialWash As SKColor
            Friend BodyGlow As SKColor
            Friend TopSheen As SKColor
        End Structure

        ''' <summary>
        ''' Each layer is painted over the ones before it, so the order fill, glow, wash, sheen,
        ''' highlight, shade, borders sets what ends up on top.
        ''' </summary>
        Friend Sub DrawActionChrome(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            baseRect As SKRect,
            radius As Single,
            dpi As Single,
            spec As DRAVOLIOActionChromeSpec)
            If _disposed OrElse canvas Is Nothing Then
                Return
            End If

            ' A rect one pixel or less in width or height gets no chrome at all.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
                Return
            End If

            radius = PixelSnap.SafeRadius(radius)
            dpi = PixelSnap.SafeDpi(dpi)

            ' Reset drops the outline from the previous call; without it AddRoundRect would add a
            ' second shape to the path.
            _roundRectPath.Reset()
            _roundRectPath.AddRoundRect(baseRect, radius, radius)

            ' 1) Fill + interior material.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawActionChromeMaterialBody(
                canvas,
                ctx,
                baseRect,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3) Then
                ' Fallback used when the material gateway does not draw the body. It is a vertical
                ' three-stop gradient: the top is 18% of the way from FillTop to FillBottom, the
                ' stop at 55% height is 48% of the way, and the bottom is FillBottom mixed 4%
                ' toward black.
                Dim surfaceTintTopStop As SKColor =
                    ColorMath.MixLinear(spec.FillTop, spec.FillBottom, 0.18F)
                Dim surfaceTintMidStop As SKColor =
                    ColorMath.MixLinear(spec.FillTop, spec.FillBottom, 0.48F)
                Dim baseBottomStop As SKColor =
                    ColorMath.MixLinear(spec.FillBottom, SKColors.Black, 0.04F)
                Using fillShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(baseRect.Left, baseRect.Top),
                    New SKPoint(baseRect.Left, baseRect.Bottom),
                    New SKColor() {surfaceTintTopStop, surfaceTintMidStop, baseBottomStop},
                    New Single() {0.0F, 0.55F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareFillPaint()
                    _fillPaint.Shader = fillShader
                    canvas.DrawPath(_roundRectPath, _fillPaint)
                    ' The shader is cleared before the Using block disposes it, so the shared
                    ' paint never holds a released shader.
                    _fillPaint.Shader = Nothing
                End Using
            End If

            ' 2) Body glow.
            If spec.BodyGlow.Alpha <> 0 Then
                ' The glow center sits 58% of the way down, and its radius is 0.9 of the larger
                ' side. For a 100×40 rect the radius is 90 and the center is at Top+23.2. A
                ' BodyGlow alpha of 200 gives a center alpha of 64.
                Dim glowCenterX As Single = baseRect.MidX
                Dim glowCenterY As Single = baseRect.Top + (baseRect.Height * 0.58F)
                Dim glowRadius As Single = Math.Max(baseRect.Width, baseRect.Height) * 0.9F
                Dim glowCenterColor As SKColor =
                    ColorMath.WithAlpha(
                        ColorMath.MixLinear(spec.BodyGlow, spec.FillTop, 0.6F),
                        CByte(Math.Max(0, Math.Min(255, CInt(spec.BodyGlow.Alpha * 0.32F)))))

                Using glowShader As SKShader = SKShader.CreateRadialGradient(
                    New SKPoint(glowCenterX, glowCenterY),
                    glowRadius,
                    New SKColor() {
                        glowCenterColor,
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareFillPaint()
                    _fillPaint.Shader = glowShader
                    canvas.DrawPath(_roundRectPath, _fillPaint)
                    _fillPaint.Shader = Nothing
                End Using
            End If

            ' 3) Material wash.
            If spec.MaterialWash.Alpha <> 0 Then
                ' The wash fades from 10% of the color's alpha at the top to 6% at mid height,
                ' then to transparent at the bottom. An alpha of 200 gives 20 and 12.
                Using washShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(baseRect.Left, baseRect.Top),
                    New SKPoint(baseRect.Left, baseRect.Bottom),
                    New SKColor() {
                        ColorMath.WithAlpha(spec.MaterialWash, CByte(Math.Max(0, Math.Min(255, CInt(spec.MaterialWash.Alpha * 0.1F))))),
                        ColorMath.WithAlpha(spec.MaterialWash, CByte(Math.Max(0, Math.Min(255, CInt(spec.MaterialWash.Alpha * 0.06F))))),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareFillPaint()
                    _fillPaint.Shader = washShader
                    canvas.DrawPath(_roundRectPath, _fillPaint)
                    _fillPaint.Shader = Nothing
                End Using
            End If

            ' 4) Top sheen.
            If spec.TopSheen.Alpha <> 0 Then
                ' The band is at least 2 dpi-scaled pixels tall or 20% of the height, whichever is
                ' larger. At dpi 1, a 40 px rect gives 8 and a 5 px rect gives 2. It is drawn as a
                ' plain rectangle across the top.
                Dim sheenHeight As Single = Math.Max(2.0F * dpi, baseRect.Height * 0.2F)
                Dim sheenRect As New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, baseRect.Top + sheenHeight)

                Dim sheenTopColor As SKColor = ColorMath.WithAlpha(
                    ColorMath.MixLinear(spec.TopSheen, spec.FillTop, 0.68F),
                    CByte(Math.Max(0, Math.Min(255, CInt(spec.TopSheen.Alpha * 0.12F)))))

                Using sheenShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(sheenRect.Left, sheenRect.Top),
                    New SKPoint(sheenRect.Left, sheenRect.Bottom),
                    New SKColor() {sheenTopColor, SKColors.Transparent},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareFillPaint()
                    _fillPaint.Shader = sheenShader
                    canvas.DrawRect(sheenRect, _fillPaint)
                    _fillPaint.Shader = Nothing
                End Using
            End If

            ' 5) Inner highlight.
            If spec.InnerHighlight.Alpha <> 0 Then
                ' The gradient ends at 10% of the height. Clamp mode keeps the rest of the path
                ' transparent, so only a thin top band shows.
                Dim highlightBand As Single = baseRect.Height * 0.1F
                Using innerHighlightShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(baseRect.Left, baseRect.Top),
                    New SKPoint(baseRect.Left, baseRect.Top + highlightBand),
                    New SKColor() {ColorMath.WithAlpha(spec.InnerHighlight, CByte(Math.Max(0, Math.Min(255, CInt(spec.InnerHighlight.Alpha * 0.1F))))), SKColors.Transparent},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareFillPaint()
                    _fillPaint.Shader = innerHighlightShader
                    canvas.DrawPath(_roundRectPath, _fillPaint)
                    _fillPaint.Shader = Nothing
                End Using
            End If

            ' 6) Bottom inner shade.
            If spec.InnerShade.Alpha <> 0 Then
                ' The shade is transparent down to 60% of the height, reaches 44% of the color's
                ' alpha at 85%, and 72% at the bottom. Multiply blending darkens what is already
                ' painted rather than covering it.
                Using innerShadeShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(baseRect.Left, baseRect.Top),
                    New SKPoint(baseRect.Left, baseRect.Bottom),
                    New SKColor() {
                        SKColors.Transparent,
                        ColorMath.WithAlpha(spec.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(spec.InnerShade.Alpha * 0.44F))))),
                        ColorMath.WithAlpha(spec.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(spec.InnerShade.Alpha * 0.72F)))))
                    },
                    New Single() {0.6F, 0.85F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareFillPaint(SKBlendMode.Multiply)
                    _fillPaint.Shader = innerShadeShader
                    canvas.DrawPath(_roundRectPath, _fillPaint)
                    _fillPaint.Shader = Nothing
                    ' Restores SrcOver so the shared paint is not left in Multiply mode after this
                    ' layer.
                    _fillPaint.BlendMode = SKBlendMode.SrcOver
                End Using
            End If

            ' Borders use 18% (outer) and 8% (inner) of their colors' alpha, so the outline stays
            ' faint even with opaque spec colors.
            Dim outerBorderStrokeColor As SKColor =
                ColorMath.WithAlpha(
                    spec.BorderOuter,
                    CByte(Math.Max(0, Math.Min(255, CInt(spec.BorderOuter.Alpha * 0.18F)))))
            Dim innerBorderStrokeColor As SKColor =
                ColorMath.WithAlpha(
                    spec.BorderInner,
                    CByte(Math.Max(0, Math.Min(255, CInt(spec.BorderInner.Alpha * 0.08F)))))

            ' 7) Outer border.
            PrepareStrokePaint(Math.Max(1.0F, dpi), outerBorderStrokeColor)
            ' The stroke is centered on the path edge and is at least 1 px wide at any dpi.
            canvas.DrawRoundRect(baseRect, radius, radius, _strokePaint)

            ' 8) Inner border.
            Dim strokeWidth As Single = Math.Max(1.0F, dpi)
            ' The inner border is inset by the outer stroke width. Its radius comes from
            ' CornerRadii.ResolveInsetRadiusPx, so its corners follow the smaller shape.
            Dim inset As SKRect = PixelSnap.InsetAll(baseRect, strokeWidth)

            ' Skipped when the inset leaves 2 px or less, where a second outline would collapse
            ' onto the first.
            If inset.Width > 2.0F AndAlso inset.Height > 2.0F Then
                Dim rInner As Single = CornerRadii.ResolveInsetRadiusPx(radius, strokeWidth)

                PrepareStrokePaint(Math.Max(0.8F, dpi * 0.8F), innerBorderStrokeColor)
                canvas.DrawRoundRect(inset, rInner, rInner, _strokePaint)
            End If
        End Sub

        ''' <summary>
        ''' The Dip fields are multiplied by dpi when drawn. The Alpha bytes are applied directly,
        ''' not scaled from the colors' own alpha.
        ''' </summary>
        Friend Structure DRAVOLIOBarChromeFxSpec
            Friend TopLift As SKColor
            Friend Sheen As SKColor
            Friend [Base] As SKColor
            Friend BottomShade As SKColor
            Friend InnerHighlightBase As SKColor
            Friend InnerShadowBase As SKColor
            Friend ShadowBase As SKColor

            Friend BulgeAlpha As Byte
            Friend SpecularAlpha As Byte
            Friend ShadowAlpha As Byte

            Friend SpecularBandHDip As Single
            Friend SpecularTopPadDip As Single
            Friend ShadowDyDip As Single
            Friend ShadowSigmaDip As Single
            Friend ShadowCasterHDip As Single
        End Structure

        ''' <summary>
        ''' The spec is a structure passed by value, so the changes affect only the returned copy.
        ''' States other than the three listed return it unchanged.
        ''' </summary>
        Friend Shared Function MorphActionChromeSpecByState(
            baseSpec As DRAVOLIOActionChromeSpec,
            state As DRAVOLIOVisualInteractionState) As DRAVOLIOActionChromeSpec
            Select Case state
                Case DRAVOLIOVisualInteractionState.Hover
                    baseSpec.FillTop = ColorMath.MixLinear(baseSpec.FillTop, SKColors.White, 0.06F)
                    baseSpec.FillBottom = ColorMath.MixLinear(baseSpec.FillBottom, SKColors.White, 0.04F)
                    ' CInt rounds, and Min/Max hold the result to 0–255 before CByte, so boosts
                    ' above 1 cannot overflow. A BodyGlow alpha of 220 × 1.25 = 275 becomes 255.
                    baseSpec.BodyGlow = ColorMath.WithAlpha(baseSpec.BodyGlow, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.BodyGlow.Alpha * 1.25F)))))
                    baseSpec.TopSheen = ColorMath.WithAlpha(baseSpec.TopSheen, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.TopSheen.Alpha * 1.15F)))))
                    baseSpec.InnerShade = ColorMath.WithAlpha(baseSpec.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.InnerShade.Alpha * 0.75F)))))
                Case DRAVOLIOVisualInteractionState.Pressed
                    baseSpec.FillTop = ColorMath.MixLinear(baseSpec.FillTop, SKColors.Black, 0.08F)
                    baseSpec.FillBottom = ColorMath.MixLinear(baseSpec.FillBottom, SKColors.Black, 0.12F)
                    baseSpec.BodyGlow = ColorMath.WithAlpha(baseSpec.BodyGlow, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.BodyGlow.Alpha * 0.6F)))))
                    baseSpec.TopSheen = ColorMath.WithAlpha(baseSpec.TopSheen, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.TopSheen.Alpha * 0.5F)))))
                    baseSpec.InnerShade = ColorMath.WithAlpha(baseSpec.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.InnerShade.Alpha * 1.4F)))))
                Case DRAVOLIOVisualInteractionState.Focused
                    baseSpec.FillTop = ColorMath.MixLinear(baseSpec.FillTop, SKColors.White, 0.03F)
                    baseSpec.BodyGlow = ColorMath.WithAlpha(baseSpec.BodyGlow, CByte(Math.Max(0, Math.Min(255, CInt(baseSpec.BodyGlow.Alpha * 1.1F)))))
            End Select

            Return baseSpec
        End Function

        ''' <summary>
        ''' The two top bands are drawn inside a rounded clip. The shadow and strokes after it are
        ''' drawn outside that clip callback.
        ''' </summary>
        Friend Sub DrawBarChromeFx(
            canvas As SKCanvas,
            r As SKRect,
            radiusPx As Single,
            dpi As Single,
            spec As DRAVOLIOBarChromeFxSpec)
            If _disposed OrElse canvas Is Nothing Then
                Return
            End If

            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            ' Shared clip so both specular and sheen stay inside the surface shape.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    ' 1) Top specular lift.
                    Dim specBand As Single = Math.Max(1.0F, spec.SpecularBandHDip * dpi)
                    ' The band is at least 1 px tall; for example, SpecularBandHDip 6 at dpi 1.5
                    ' gives 9 px. The gradient goes from BulgeAlpha to a third of it at 55% height
                    ' (integer division, so 100 gives 33), then to transparent.
                    Dim specRect As New SKRect(r.Left, r.Top, r.Right, r.Top + specBand)

                    Using gSpec As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(specRect.Left, specRect.Top),
                        New SKPoint(specRect.Left, specRect.Bottom),
                        New SKColor() {
                            ColorMath.WithAlpha(spec.TopLift, spec.BulgeAlpha),
                            ColorMath.WithAlpha(spec.TopLift, CByte(spec.BulgeAlpha \ 3)),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.55F, 1.0F},
                        SKShaderTileMode.Clamp)
                        PrepareEffectPaint()
                        _effectPaint.Shader = gSpec
                        canvas.DrawRect(specRect, _effectPaint)
                        _effectPaint.Shader = Nothing
                    End Using

                    ' 2) Sheen near the very top edge.
                    Dim sheenTopPad As Single = Math.Max(0.0F, spec.SpecularTopPadDip * dpi)
                    ' The sheen is inset 1 px on each side and starts SpecularTopPadDip·dpi below
                    ' the top. Its height is 65% of the specular band, at least 1 px; a 9 px band
                    ' gives 5.85.
                    Dim sheenRect As New SKRect(
                        r.Left + 1.0F,
                        r.Top + sheenTopPad,
                        r.Right - 1.0F,
                        r.Top + sheenTopPad + Math.Max(1.0F, specBand * 0.65F))

                    Using gSheen As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(sheenRect.Left, sheenRect.Top),
                        New SKPoint(sheenRect.Left, sheenRect.Bottom),
                        New SKColor() {
                            ColorMath.WithAlpha(spec.Sheen, spec.SpecularAlpha),
                            ColorMath.WithAlpha(spec.Sheen, CByte(spec.SpecularAlpha \ 4)),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.35F, 1.0F},
                        SKShaderTileMode.Clamp)
                        PrepareEffectPaint()
                        _effectPaint.Shader = gSheen
                        canvas.DrawRect(sheenRect, _effectPaint)
                        _effectPaint.Shader = Nothing
                    End Using
                End Sub)

            ' 3) Tight inner depth shade (contact shadow).
            Dim innerShadeWidth As Single = Math.Max(1.0F, spec.ShadowCasterHDip * dpi)
            ' The strip sits 1 px inside the bottom and side edges and is ShadowCasterHDip·dpi
            ' tall, at least 1 px.
            Dim innerShadeRect As New SKRect(
                r.Left + 1.0F,
                r.Bottom - innerShadeWidth - 1.0F,
                r.Right - 1.0F,
                r.Bottom - 1.0F)

            ' The caster is shifted down by ShadowDyDip·dpi. A negative value is clamped to 0, so
            ' the shadow never moves upward.
            Dim innerShadeOffsetY As Single = Math.Max(0.0F, spec.ShadowDyDip * dpi)
            Dim innerShadeCasterRect As New SKRect(
                innerShadeRect.Left,
                innerShadeRect.Top + innerShadeOffsetY,
                innerShadeRect.Right,
                innerShadeRect.Bottom + innerShadeOffsetY)

            ' The shadow radius is one pixel less than the surface radius, and the blur sigma is
            ' kept at 0.01 or more. The color uses ShadowAlpha directly.
            DRAVOLIOShadowPainter.DrawImmediateBlurredRoundRectShadow(
                canvas,
                innerShadeCasterRect,
                Math.Max(0.0F, radiusPx - 1.0F),
                Math.Max(0.01F, spec.ShadowSigmaDip * dpi),
                ColorMath.WithAlpha(spec.ShadowBase, spec.ShadowAlpha))
            PrepareStrokePaint(Math.Max(1.0F, dpi * 0.9F), ColorMath.WithAlpha(spec.InnerHighlightBase, 18.0F))
            ' The highlight stroke is inset by max(1, dpi). It is skipped when the inset leaves 2
            ' px or less.
            Dim highlightInset As SKRect = PixelSnap.InsetAll(r, Math.Max(1.0F, dpi))
            If highlightInset.Width > 2.0F AndAlso highlightInset.Height > 2.0F Then
                Dim highlightInsetRadius As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, Math.Max(1.0F, dpi))
                canvas.DrawRoundRect(highlightInset, highlightInsetRadius, highlightInsetRadius, _strokePaint)
            End If
            ' The final stroke traces the outer edge of r itself, at least 1 px wide.
            PrepareStrokePaint(Math.Max(1.0F, dpi), ColorMath.WithAlpha(spec.InnerShadowBase, 22.0F))
            canvas.DrawRoundRect(r, radiusPx, radiusPx, _strokePaint)
        End Sub

        ''' <summary>
        ''' Opaque white leaves the paint's color from altering the shader's output. The shader and
        ''' image filter are cleared so nothing carries over from an earlier layer.
        ''' </summary>
        Private Sub PrepareFillPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
            _fillPaint.IsAntialias = True
            _fillPaint.IsDither = True
            _fillPaint.Style = SKPaintStyle.Fill
            _fillPaint.Color = SKColors.White
            _fillPaint.Shader = Nothing
            _fillPaint.ImageFilter = Nothing
            _fillPaint.BlendMode = blendMode
        End Sub

        Private Sub PrepareEffectPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
            _effectPaint.IsAntialias = True
            _effectPaint.IsDither = True
            _effectPaint.Style = SKPaintStyle.Fill
            _effectPaint.Color = SKColors.White
            _effectPaint.Shader = Nothing
            _effectPaint.ImageFilter = Nothing
            _effectPaint.BlendMode = blendMode
        End Sub

        Private Sub PrepareStrokePaint(strokeWidth As Single, color As SKColor)
            _strokePaint.IsAntialias = True
            _strokePaint.IsDither = True
            _strokePaint.Style = SKPaintStyle.Stroke
            _strokePaint.StrokeJoin = SKStrokeJoin.Round
            _strokePaint.StrokeCap = SKStrokeCap.Round
            ' The width is never below 0.1, even when the caller's value is zero or negative.
            _strokePaint.StrokeWidth = Math.Max(0.1F, strokeWidth)
            _strokePaint.Color = color
            _strokePaint.Shader = Nothing
            _strokePaint.ImageFilter = Nothing
            _strokePaint.BlendMode = SKBlendMode.SrcOver
        End Sub

        ''' <summary>
        ''' Exceptions during disposal are passed to DRAVOLIOExceptionSilencer instead of thrown, so
        ''' one failing release does not stop Dispose from releasing the rest.
        ''' </summary>
        Private Shared Sub SafeDispose(resource As IDisposable)
            If resource Is Nothing Then
                Return
            End If

            Try
                resource.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(SafeDispose))
            End Try
        End Sub

    End Class

End Namespace
