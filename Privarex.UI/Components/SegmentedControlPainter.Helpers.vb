' Builds the specs and paints the pieces that the Draw method in the other part of this class
' layers onto a segmented control. One set of helpers turns theme colors into chip base and FX
' specs for the track and the indicator. Another draws the track's two-pass rim. The largest
' routine paints the selected indicator as a stack of translucent passes over one per-corner
' rounded rect. Three SKPaint fields owned by the instance are reused by every pass, and each pass
' calls its Prepare method first, so no pass inherits blend mode, shader or style left over from
' an earlier one.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    Partial Friend NotInheritable Class SegmentedControlPainter

#Region "Helpers"

        ''' <summary>
        ''' Builds the track base spec. The two gradient colors are forced opaque and their alpha is
        ''' passed separately through ResolveBaseAlpha, so a theme color with alpha 0 counts as
        ''' fully opaque. For example, a FillTop alpha of 0 and a FillBottom alpha of 200 give end
        ''' alphas of 255 and 200 and a mid alpha of (255+200)\2 = 227, placed at PillMidT 0.5.
        ''' </summary>
        Private Shared Function BuildSegmentedControlPillSpec(sw As IMASSegmentedControlTheme) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec
            Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
                ForceOpaque(sw.Track.FillTop),
                ForceOpaque(sw.Track.FillBottom),
                PillMidT,
                ResolveBaseAlpha(sw.Track.FillTop),
                ResolveMidAlpha(sw.Track.FillTop, sw.Track.FillBottom),
                ResolveBaseAlpha(sw.Track.FillBottom))
        End Function

        ''' <summary>
        ''' Uses the same construction as the pill spec but takes the indicator colors, and
        ''' IndicatorMidT 0.52 places the mid stop just below the vertical center.
        ''' </summary>
        Private Shared Function BuildSegmentedControlIndicatorSpec(sw As IMASSegmentedControlTheme) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec
            Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
                ForceOpaque(sw.Indicator.FillTop),
                ForceOpaque(sw.Indicator.FillBottom),
                IndicatorMidT,
                ResolveBaseAlpha(sw.Indicator.FillTop),
                ResolveMidAlpha(sw.Indicator.FillTop, sw.Indicator.FillBottom),
                ResolveBaseAlpha(sw.Indicator.FillBottom))
        End Function

        ''' <summary>
        ''' Copies the track theme's wash and inner-gloss settings field for field, so all of the
        ''' track's FX values come from the theme.
        ''' </summary>
        Private Shared Function BuildSegmentedControlPillFxSpec(track As DRAVOLIOSegmentedControlTrackTheme) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec
            Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
                .WashColor = track.WashColor,
                .WashAlpha = track.WashAlpha,
                .InnerGlossColor = track.InnerGlossColor,
                .InnerGlossAlpha = track.InnerGlossAlpha,
                .InnerGlossFadeT = track.InnerGlossFadeT,
                .InnerInsetMul = track.InnerInsetMul,
                .InnerRadMul = track.InnerRadMul
            }
        End Function

        ''' <summary>
        ''' Unlike the track, the indicator FX are not read from the segmented-control theme. The
        ''' colors are blends of the app brand palette and the alphas and geometry factors are
        ''' fixed, so a wash alpha of 30 and a gloss alpha of 26 apply under every theme.
        ''' </summary>
        Private Shared Function BuildSegmentedControlIndicatorFxSpec(app As IMASAppTheme) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec
            Dim washColor As SKColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandPrimary, 0.18F)
            Dim shineColor As SKColor = ColorMath.Mix(SKColors.White, DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, 0.08F)
            Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec() With {
                .WashColor = washColor,
                .WashAlpha = 30,
                .InnerGlossColor = shineColor,
                .InnerGlossAlpha = 26,
                .InnerGlossFadeT = 0.24F,
                .InnerInsetMul = 0.06F,
                .InnerRadMul = 0.86F
            }
        End Function

        ''' <summary>
        ''' Draws the track rim in two passes over the same rounded rect. The first is an outer rim
        ''' at 1.08 times the theme alpha and 1.06 hairlines wide. The second is a lighter inner
        ''' rim, mixed with white, at 0.36 times the alpha and inset by about 1 DIP. For example, a
        ''' rim alpha of 200 gives an outer alpha of 216 and an inner alpha of 72.
        ''' </summary>
        Private Shared Sub DrawSegmentedControlPillRim(canvas As SKCanvas,
                                                       pillR As SKRect,
                                                       radBase As Single,
                                                       dpi As Single,
                                                       hairW As Single,
                                                       sw As IMASSegmentedControlTheme)
            ' A null canvas or a pill of 1 px or less in either dimension draws nothing.
            If canvas Is Nothing OrElse pillR.Width <= 1.0F OrElse pillR.Height <= 1.0F Then Return

            Dim baseRim As SKColor = sw.Track.RimColor
            ' A fully transparent theme rim color skips both passes.
            If baseRim.Alpha = 0 Then Return

            ' The Min clamp keeps CByte from overflowing, because a theme alpha of 240 times 1.08
            ' is 259.2.
            Dim rimA As Byte = CByte(System.Math.Min(255.0F, baseRim.Alpha * 1.08F))
            Dim rimW As Single = System.Math.Max(hairW * 1.06F, 1.0F)
            DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, pillR, radBase, baseRim, rimA, rimW, dpi, 0.0F, DRAVOLIOVisualInteractionOverlayShape.Closed)

            Dim innerR As SKColor = ColorMath.Mix(baseRim, SKColors.White, 0.18F)
            Dim innerRimA As Byte = CByte(System.Math.Min(255.0F, baseRim.Alpha * 0.36F))
            Dim innerRimW As Single = System.Math.Max(hairW * 0.72F, 1.0F)
            ' The inset is 1 DIP in px with a 1 px floor, so the inner rim stays separate from the
            ' outer rim even below a dpi of 1.
            Dim insetDip As Single = System.Math.Max(
                1.0F * dpi,
                1.0F)
            DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, pillR, radBase, innerR, innerRimA, innerRimW, dpi, insetDip, DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Paints the indicator material as a series of passes over one round rect: a base
        ''' gradient, a flat wash, an inset top gloss, a multiply shadow in the lower half, a radial
        ''' glow and two strokes. The order matters because each translucent pass tints the result
        ''' of the ones before it, and the strokes come last so they stay crisp on top.
        ''' </summary>
        Private Sub DrawIndicatorMaterialPerCorner(canvas As SKCanvas,
                                                   r As SKRect,
                                                   dpi As Single,
                                                   radiusPx As Single,
                                                   segmentIndex As Integer,
                                                   segmentCount As Integer,
                                                   fillTop As SKColor,
                                                   fillBottom As SKColor,
                                                   fxSpec As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec,
                                                   hairW As Single,
                                                   app As IMASAppTheme)
            ' app is required because the shadow, glow and rim colors all come from its Foundation
            ' palette.
            If canvas Is Nothing OrElse app Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim tl As Single
            Dim tr As Single
            Dim br As Single
            Dim bl As Single
            ' Corner radii depend on the segment's position, so the strip ends match the pill's
            ' radius and the inner edges stay tight.
            ResolveIndicatorCornerRadii(segmentIndex, segmentCount, radiusPx, tl, tr, br, bl)

            ' The round rect is built once and shared by every pass, and it is disposed when this
            ' Using block ends.
            Using indicatorRR As SKRoundRect = BuildPerCornerRoundRect(r, tl, tr, br, bl)
                ' Draws a vertical top-to-bottom fill. The alpha of each color goes through
                ' ResolveBaseAlpha, so a zero-alpha theme color is drawn opaque here as well.
                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {
                        ForceOpaque(fillTop).WithAlpha(ResolveBaseAlpha(fillTop)),
                        ForceOpaque(fillBottom).WithAlpha(ResolveBaseAlpha(fillBottom))},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    PrepareIndicatorFillPaint(SKBlendMode.SrcOver)
                    _indicatorFillPaint.Shader = shader
                    canvas.DrawRoundRect(indicatorRR, _indicatorFillPaint)
                    ' The shader is detached before its Using block disposes it, so the shared
                    ' paint never holds a disposed shader.
                    _indicatorFillPaint.Shader = Nothing
                End Using

                ' Skipped when the wash alpha is zero.
                If fxSpec.WashAlpha > 0 Then
                    PrepareIndicatorFxPaint(SKBlendMode.SrcOver)
                    _indicatorFxPaint.Color = fxSpec.WashColor.WithAlpha(fxSpec.WashAlpha)
                    canvas.DrawRoundRect(indicatorRR, _indicatorFxPaint)
                End If

                If fxSpec.InnerGlossAlpha > 0 Then
                    ' The inset is a fraction of the height, with a floor of 1 px, and a negative
                    ' multiplier counts as 0. For example, a height of 30 with 0.06 gives 1.8 px.
                    Dim insetPx As Single = System.Math.Max(1.0F, r.Height * System.Math.Max(0.0F, fxSpec.InnerInsetMul))
                    Dim rr2 As SKRect = r
                    rr2.Inflate(-insetPx, -insetPx)
                    ' When the inset rect is too small, the gloss pass is skipped.
                    If rr2.Width > 2.0F AndAlso rr2.Height > 2.0F Then
                        ' Each outer corner radius is reduced for the inset by
                        ' CornerRadii.ResolveInsetRadiusPx before the inner round rect is built.
                        Dim insetTl As Single = CornerRadii.ResolveInsetRadiusPx(tl, insetPx)
                        Dim insetTr As Single = CornerRadii.ResolveInsetRadiusPx(tr, insetPx)
                        Dim insetBr As Single = CornerRadii.ResolveInsetRadiusPx(br, insetPx)
                        Dim insetBl As Single = CornerRadii.ResolveInsetRadiusPx(bl, insetPx)
                        Using innerRR As SKRoundRect = BuildPerCornerRoundRect(rr2, insetTl, insetTr, insetBr, insetBl)
                            ' The fade point is clamped to 5–95 % of the inner height. For
                            ' example, a height of 26 with 0.24 ends the gloss 6.24 px below the
                            ' top, and Clamp holds the transparent color below that point.
                            Dim fadeT As Single = System.Math.Max(0.05F, System.Math.Min(0.95F, fxSpec.InnerGlossFadeT))
                            Dim fadeY As Single = rr2.Top + rr2.Height * fadeT
                            Using shader As SKShader = SKShader.CreateLinearGradient(
                                New SKPoint(rr2.Left, rr2.Top),
                                New SKPoint(rr2.Left, fadeY),
                                New SKColor() {fxSpec.InnerGlossColor.WithAlpha(fxSpec.InnerGlossAlpha), fxSpec.InnerGlossColor.WithAlpha(CByte(0))},
                                New Single() {0.0F, 1.0F},
                                SKShaderTileMode.Clamp)
                                PrepareIndicatorFxPaint(SKBlendMode.SrcOver)
                                _indicatorFxPaint.Shader = shader
                                canvas.DrawRoundRect(innerRR, _indicatorFxPaint)
                                _indicatorFxPaint.Shader = Nothing
                            End Using
                        End Using
                    End If
                End If

                ' The shadow gradient starts at 46 % of the height with alpha 0, so Clamp leaves
                ' the upper part untouched. It reaches 18 at 58 % of the span and 34 at the
                ' bottom, and Multiply darkens what is already drawn there.
                Dim shadowCy As Single = r.Top + r.Height * 0.46F
                Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, shadowCy),
                New SKPoint(r.Left, r.Bottom),
                New SKColor() {
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.ShadowBase.WithAlpha(CByte(0)),
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.ShadowBase.WithAlpha(CByte(18)),
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.ShadowBase.WithAlpha(CByte(34))},
                New Single() {0.0F, 0.58F, 1.0F},
                SKShaderTileMode.Clamp)
                    PrepareIndicatorFxPaint(SKBlendMode.Multiply)
                    _indicatorFxPaint.Shader = shader
                    canvas.DrawRoundRect(indicatorRR, _indicatorFxPaint)
                    _indicatorFxPaint.Shader = Nothing
                    ' The blend mode is reset to SrcOver so the fx paint is not left in Multiply
                    ' after this pass.
                    _indicatorFxPaint.BlendMode = SKBlendMode.SrcOver
                End Using

                ' The glow is centered at 38 % of the height. Its radius is the larger of 0.55
                ' times the width and 0.82 times the height. For example, a 100×30 rect gives
                ' max(55, 24.6) = 55, so the glow covers wide and tall rects alike.
                Dim glowCx As Single = r.MidX
                Dim glowCy As Single = r.Top + r.Height * 0.38F
                Dim glowRadius As Single = System.Math.Max(r.Width * 0.55F, r.Height * 0.82F)
                Using shader As SKShader = SKShader.CreateRadialGradient(
                    New SKPoint(glowCx, glowCy),
                    glowRadius,
                    New SKColor() {
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandSilverSoft, SKColors.White, 0.18F).WithAlpha(CByte(18)),
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, DRAVOLIOAppThemeContracts.Foundation(app).Surface.MaterialWash, 0.32F).WithAlpha(CByte(6)),
                    SKColors.Transparent},
                        New Single() {0.0F, 0.58F, 1.0F},
                        SKShaderTileMode.Clamp)
                    PrepareIndicatorFxPaint(SKBlendMode.SrcOver)
                    _indicatorFxPaint.Shader = shader
                    canvas.DrawRoundRect(indicatorRR, _indicatorFxPaint)
                    _indicatorFxPaint.Shader = Nothing
                End Using

                ' Two strokes on the same path: first a brand-highlight rim at alpha 92 and at
                ' least one hairline wide, then a lighter edge at alpha 72 and 0.75 of a hairline
                ' (floored at 1 px) on top of it.
                Dim rimBaseTop As SKColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, SKColors.White, 0.14F)
                PrepareIndicatorStrokePaint(
                    System.Math.Max(hairW, 1.0F),
                    rimBaseTop.WithAlpha(CByte(92)))
                canvas.DrawRoundRect(indicatorRR, _indicatorStrokePaint)

                Dim rimEdge As SKColor = ColorMath.Mix(rimBaseTop, SKColors.White, 0.22F)
                Dim rimEdgeA As Byte = CByte(System.Math.Min(255, 72))
                Dim rimEdgeW As Single = System.Math.Max(hairW * 0.75F, 1.0F)
                PrepareIndicatorStrokePaint(rimEdgeW, rimEdge.WithAlpha(rimEdgeA))
                canvas.DrawRoundRect(indicatorRR, _indicatorStrokePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Resets every property that any pass changes. The color is opaque white so that the
        ''' paint's own alpha does not scale the shader output.
        ''' </summary>
        Private Sub PrepareIndicatorFillPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
            _indicatorFillPaint.IsAntialias = True
            _indicatorFillPaint.IsDither = True
            _indicatorFillPaint.Style = SKPaintStyle.Fill
            _indicatorFillPaint.Color = SKColors.White
            _indicatorFillPaint.Shader = Nothing
            _indicatorFillPaint.ImageFilter = Nothing
            _indicatorFillPaint.BlendMode = blendMode
        End Sub

        ''' <summary>
        ''' Gives the same reset to the fx paint, which is shared by the wash, gloss, shadow and
        ''' glow passes; the shadow pass relies on the blend-mode argument here to switch to
        ''' Multiply.
        ''' </summary>
        Private Sub PrepareIndicatorFxPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
            _indicatorFxPaint.IsAntialias = True
            _indicatorFxPaint.IsDither = True
            _indicatorFxPaint.Style = SKPaintStyle.Fill
            _indicatorFxPaint.Color = SKColors.White
            _indicatorFxPaint.Shader = Nothing
            _indicatorFxPaint.ImageFilter = Nothing
            _indicatorFxPaint.BlendMode = blendMode
        End Sub

        ''' <summary>
        ''' The stroke width has a floor of 0.1 px. Round joins and caps keep the rim smooth at the
        ''' corners.
        ''' </summary>
        Private Sub PrepareIndicatorStrokePaint(strokeWidth As Single, color As SKColor)
            _indicatorStrokePaint.IsAntialias = True
            _indicatorStrokePaint.IsDither = True
            _indicatorStrokePaint.Style = SKPaintStyle.Stroke
            _indicatorStrokePaint.StrokeJoin = SKStrokeJoin.Round
            _indicatorStrokePaint.StrokeCap = SKStrokeCap.Round
            _indicatorStrokePaint.StrokeWidth = System.Math.Max(0.1F, strokeWidth)
            _indicatorStrokePaint.Color = color
            _indicatorStrokePaint.Shader = Nothing
            _indicatorStrokePaint.ImageFilter = Nothing
            _indicatorStrokePaint.BlendMode = SKBlendMode.SrcOver
        End Sub

        ''' <summary>
        ''' A null resource is ignored. An exception thrown by Dispose goes to
        ''' DRAVOLIOExceptionSilencer, so the painter's Dispose still reaches the remaining paints.
        ''' </summary>
        Private Shared Sub SafeDispose(resource As IDisposable)
            If resource Is Nothing Then Return
            Try
                resource.Dispose()
            Catch ex As System.Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(SafeDispose))
            End Try
        End Sub

#End Region

    End Class

End Namespace
