' Paints one list popup row onto a Skia canvas in this order: a rounded base fill, then an inner
' stroked film, then a rim stroke, and finally a single line of text on top. DrawRow looks up the
' theme's list family and builds an interaction overlay spec for the normalised row state. Every
' colour helper then works from that spec's fill or ring alpha, read as a strength from 0 to 1, so
' the fill, film, rim and text change together. The instance holds only an optional typography and
' a disposed flag. All helpers are shared and keep no state, so one painter serves every row until
' Dispose.
Imports System.Collections.Generic
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.General
Imports Privarex.UI.Rendering

Namespace Components.ListPopup

    Friend NotInheritable Class ListRowPainter
        Implements IDisposable
        ''' <summary>
        ''' Set by Dispose. Once true, DrawRow returns without drawing, and nothing else is
        ''' released.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Optional. When present, the text is drawn with it in the SelectionText style. When
        ''' Nothing, DrawRow falls back to the theme context and the Body style.
        ''' </summary>
        Private ReadOnly _typography As DRAVOLIOTypography

        ''' <summary>
        ''' Builds a painter with no typography, so its rows take the context-based text path.
        ''' </summary>
        Friend Sub New()
            Me.New(Nothing)
        End Sub

        Friend Sub New(typography As DRAVOLIOTypography)
            _typography = typography
        End Sub

        ''' <summary>
        ''' Draws one row: the background goes in metrics.BodyRect and the text in metrics.TextRect.
        ''' A missing canvas, context, theme or list theme ends the call silently, and so does an
        ''' empty body rectangle. A missing contract throws instead, because the interaction spec
        ''' cannot be built without it.
        ''' </summary>
        Friend Sub DrawRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, metrics As ListRowLayout.RowMetrics, dpi As Single, text As String, state As DRAVOLIOInteractionState, contract As DRAVOLIOResolvedComponentContract)
            If _disposed Then Exit Sub
            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException("contract")
            If Not PixelSnap.HasArea(metrics.BodyRect) Then Exit Sub

            ' Replaces an unusable dpi before any of the pixel conversions below.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim theme = ctx.Theme
            If theme Is Nothing Then Exit Sub

            Dim fam = DRAVOLIOAppThemeContracts.Families(theme)
            Dim t = fam.List
            If t Is Nothing Then Exit Sub

            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            ' Snaps the body rectangle with the interaction ring metrics so the base shape lines
            ' up with the ring geometry at this dpi. If snapping collapses the rectangle to no
            ' area, the row is skipped.
            Dim baseRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(metrics.BodyRect, ringMetrics)
            If Not PixelSnap.HasArea(baseRect) Then Exit Sub
            ' The state is normalised once here and the same value is passed to every colour
            ' helper.
            Dim rowState As DRAVOLIOInteractionState = DRAVOLIOInteractionResolver.NormalizeState(state)
            Dim interactionSpec = ResolveInteractionSpec(contract, rowState, theme)

            DrawRowBase(canvas, baseRect, metrics.RadiusPx, dpi, theme, t.RowSurface, rowState, interactionSpec)

            Dim textColor = ResolveTextColor(t.RowText, theme, rowState, interactionSpec)

            ' A null text is drawn as an empty string rather than skipped.
            If _typography IsNot Nothing Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas, _typography, If(text, String.Empty), metrics.TextRect, dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText, textColor,
                    TypographyTextPrimitives.TextAlign.Left)
            Else
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas, ctx, If(text, String.Empty), metrics.TextRect, dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textColor,
                    TypographyTextPrimitives.TextAlign.Left)
            End If
        End Sub

        ''' <summary>
        ''' Builds the overlay spec with the Normal intent. The null checks repeat DrawRow's, so
        ''' this helper also throws when called without a contract or theme.
        ''' </summary>
        Private Shared Function ResolveInteractionSpec(contract As DRAVOLIOResolvedComponentContract, rowState As DRAVOLIOInteractionState, theme As IMASAppTheme) As DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then Throw New ArgumentNullException("contract")
            If theme Is Nothing Then Throw New ArgumentNullException("theme")
            Return DRAVOLIOVisualInteractionScenarios.Build(contract, rowState, theme, DRAVOLIOVisualInteractionIntent.Normal)
        End Function

        ''' <summary>
        ''' Paints the background in three layers, each over the one before: the state-tinted fill,
        ''' the inner film, then the rim. A missing theme or row surface draws nothing, and so does
        ''' a rectangle that PixelSnap.HasArea rejects at a 1.0 threshold.
        ''' </summary>
        Private Shared Sub DrawRowBase(canvas As SKCanvas, rowRect As SKRect, radiusPx As Single, dpi As Single, appTheme As IMASAppTheme, rowSurface As DRAVOLIOListRowSurfaceTheme, rowState As DRAVOLIOInteractionState, interactionSpec As DRAVOLIOVisualInteractionOverlaySpec)
            If canvas Is Nothing Then Exit Sub
            If appTheme Is Nothing Then Exit Sub
            If rowSurface Is Nothing Then Exit Sub
            If Not PixelSnap.HasArea(rowRect, 1.0F) Then Exit Sub

            ' One guarded corner radius is shared by the fill, the film and the rim.
            Dim r As Single = PixelSnap.SafeRadius(radiusPx)
            Dim fillColor As SKColor = ResolveRowFillColor(rowSurface.Fill, appTheme, rowState, interactionSpec)
            ' A fully transparent fill is skipped rather than drawn.
            If fillColor.Alpha > 0 Then
                Using paintFill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = fillColor,
            .Shader = Nothing,
            .BlendMode = SKBlendMode.SrcOver
        }
                    canvas.DrawRoundRect(rowRect, r, r, paintFill)
                End Using
            End If

            DrawRowInnerFilm(canvas, rowRect, r, dpi, appTheme, rowState, interactionSpec)

            Dim borderColor As SKColor = ResolveRowBorderColor(rowSurface.Border, appTheme, rowState, interactionSpec)
            DrawRowRim(canvas, rowRect, r, dpi, borderColor, rowState, interactionSpec)
        End Sub

        ''' <summary>
        ''' Strokes a thin outline inset inside the row. Disabled and None rows get no film. For the
        ''' other states the film appears only when the spec fill is enabled, because its alpha is
        ''' scaled by the fill strength.
        ''' </summary>
        Private Shared Sub DrawRowInnerFilm(canvas As SKCanvas, rowRect As SKRect, radiusPx As Single, dpi As Single, appTheme As IMASAppTheme, rowState As DRAVOLIOInteractionState, interactionSpec As DRAVOLIOVisualInteractionOverlaySpec)
            If canvas Is Nothing Then Exit Sub
            If appTheme Is Nothing Then Exit Sub
            If Not PixelSnap.HasArea(rowRect, 2.0F) Then Exit Sub
            If rowState = DRAVOLIOInteractionState.Disabled OrElse rowState = DRAVOLIOInteractionState.None Then Exit Sub

            Dim fillStrength As Single = ResolveFillStrength(interactionSpec)
            If fillStrength <= 0.0F Then Exit Sub

            ' The inset is 0.9 logical px converted to device pixels, and never less than 1 px.
            ' The radius shrinks by the same amount so the film's corners stay concentric with the
            ' row.
            Dim inset As Single = Math.Max(1.0F, PixelSnap.ToPx(0.9F, dpi))
            Dim filmRect As SKRect = PixelSnap.InsetAll(rowRect, inset)
            If Not PixelSnap.HasArea(filmRect, 2.0F) Then Exit Sub

            Dim filmRadius As Single = PixelSnap.RadiusMinus(radiusPx, inset)
            Dim baseAlpha As Integer = ResolveRowInteractionFilmAlpha(rowState)
            If baseAlpha <= 0 Then Exit Sub

            ' Film alpha is the per-state base alpha times the fill strength. For example,
            ' Selected has base 96; with a spec fill alpha of 128 the strength is about 0.502,
            ' giving round(48.2) = 48.
            Dim filmAlpha As Integer = CInt(Math.Round(CDbl(baseAlpha) * fillStrength))
            filmAlpha = Math.Max(0, Math.Min(255, filmAlpha))
            If filmAlpha <= 0 Then Exit Sub

            Dim filmColor As SKColor
            ' Each state blends one foundation colour toward another. Focused and every other
            ' state fall through to the surface blend.
            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    filmColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Interaction.Hover.Fill.Color, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight, 0.16F)
                Case DRAVOLIOInteractionState.Selected
                    filmColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Interaction.Selected.Fill.Color, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight, 0.24F)
                Case DRAVOLIOInteractionState.Pressed
                    filmColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary, 0.22F)
                Case Else
                    filmColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop, DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, 0.35F)
            End Select

            Using paint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeWidth = Math.Max(1.0F, PixelSnap.ToPx(0.8F, dpi)),
        .Color = filmColor.WithAlpha(CByte(filmAlpha)),
        .Shader = Nothing,
        .BlendMode = SKBlendMode.SrcOver
    }
                canvas.DrawRoundRect(filmRect, filmRadius, filmRadius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Strokes the row border. A None row uses the border colour's alpha unchanged. Any other
        ''' state draws the rim only when the spec ring is enabled, and multiplies its alpha by the
        ''' ring strength.
        ''' </summary>
        Private Shared Sub DrawRowRim(canvas As SKCanvas, rowRect As SKRect, radiusPx As Single, dpi As Single, borderColor As SKColor, rowState As DRAVOLIOInteractionState, interactionSpec As DRAVOLIOVisualInteractionOverlaySpec)
            If canvas Is Nothing Then Exit Sub
            If Not PixelSnap.HasArea(rowRect, 1.0F) Then Exit Sub
            If borderColor.Alpha <= 0 Then Exit Sub

            Dim ringStrength = ResolveRingStrength(interactionSpec)
            If rowState <> DRAVOLIOInteractionState.None AndAlso ringStrength <= 0.0F Then Exit Sub

            Dim strokeWidth As Single = Math.Max(1.0F, PixelSnap.ToPx(0.9F, dpi))
            ' The stroke geometry comes from the shared primitives painter with zero offset. When
            ' it reports no value, the rim is skipped.
            Dim strokeInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo = Rendering.DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(rowRect, radiusPx, dpi, 0.0F, strokeWidth)
            If Not strokeInfo.HasValue Then Exit Sub

            ' For non-None states the border colour from ResolveRowBorderColor already carries a
            ' ring-scaled alpha, so the ring strength is applied a second time here. For example,
            ' a border alpha of 80 with ring strength 0.4 becomes CInt(32.0) = 32.
            Dim alpha As Integer = borderColor.Alpha
            If rowState <> DRAVOLIOInteractionState.None Then
                alpha = CInt(alpha * ringStrength)
            End If
            alpha = Math.Max(0, Math.Min(255, alpha))
            If alpha <= 0 Then Exit Sub

            Using paint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeWidth = strokeInfo.StrokeWidth,
        .Color = borderColor.WithAlpha(CByte(alpha)),
        .Shader = Nothing,
        .BlendMode = SKBlendMode.SrcOver
    }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Blends a state base colour toward the spec fill colour by an amount that grows with the
        ''' fill strength. The alpha is taken from the spec fill. If the state is not Hovered,
        ''' Selected, Pressed or Disabled, or the spec fill is off or transparent, the theme's base
        ''' fill is returned unchanged.
        ''' </summary>
        Private Shared Function ResolveRowFillColor(baseFill As SKColor, appTheme As IMASAppTheme, rowState As DRAVOLIOInteractionState, interactionSpec As DRAVOLIOVisualInteractionOverlaySpec) As SKColor
            If appTheme Is Nothing Then Return baseFill
            If Not interactionSpec.FillEnabled OrElse interactionSpec.Fill.Alpha = 0 Then Return baseFill

            Dim interactionColor As SKColor = interactionSpec.Fill
            Dim fillStrength As Single = ResolveFillStrength(interactionSpec)
            If fillStrength <= 0.0F Then Return baseFill

            ' Each state starts from a surface colour pulled toward its interaction colour, then
            ' moved slightly toward a brand colour.
            Dim stateBase As SKColor
            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    stateBase = ColorMath.Mix(
                        ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop, DRAVOLIOAppThemeContracts.Foundation(appTheme).Interaction.Hover.Fill.Color, 0.32F),
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                        0.08F)

                Case DRAVOLIOInteractionState.Selected
                    stateBase = ColorMath.Mix(
                        ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, DRAVOLIOAppThemeContracts.Foundation(appTheme).Interaction.Selected.Fill.Color, 0.42F),
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                        0.14F)

                Case DRAVOLIOInteractionState.Pressed
                    stateBase = ColorMath.Mix(
                        ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, DRAVOLIOAppThemeContracts.Foundation(appTheme).Interaction.Selected.Fill.Color, 0.26F),
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary,
                        0.12F)

                Case DRAVOLIOInteractionState.Disabled
                    stateBase = ColorMath.Mix(
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Neutrals.Surface1,
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Neutrals.Surface2,
                        0.24F)

                Case Else
                    Return baseFill
            End Select

            ' A worked Hovered case: a spec fill alpha of 128 gives strength 0.502. That makes
            ' mixAmount 0.36 + 0.5 × 0.502 = 0.611 and opacityScale 0.24 + 0.56 × 0.502 = 0.521,
            ' so the final alpha is round(128 × 0.521) = 67.
            Dim mixAmount As Single
            Dim opacityScale As Single
            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    mixAmount = 0.36F + 0.5F * fillStrength
                    opacityScale = 0.24F + 0.56F * fillStrength

                Case DRAVOLIOInteractionState.Selected
                    mixAmount = 0.44F + 0.5F * fillStrength
                    opacityScale = 0.34F + 0.58F * fillStrength

                Case DRAVOLIOInteractionState.Pressed
                    mixAmount = 0.42F + 0.46F * fillStrength
                    opacityScale = 0.3F + 0.54F * fillStrength

                Case DRAVOLIOInteractionState.Disabled
                    mixAmount = 0.24F + 0.34F * fillStrength
                    opacityScale = 0.2F + 0.34F * fillStrength

                Case Else
                    Return baseFill
            End Select

            mixAmount = PixelSnap.Clamp01(mixAmount)
            opacityScale = PixelSnap.Clamp01(opacityScale)

            Dim mixedColor As SKColor = ColorMath.Mix(stateBase, interactionColor, mixAmount)
            ' Only the spec fill alpha sets the result's alpha, so the theme's base fill alpha
            ' plays no part once a state colour is produced.
            Dim finalAlpha As Integer = CInt(Math.Round(CDbl(interactionColor.Alpha) * opacityScale))
            finalAlpha = Math.Max(0, Math.Min(255, finalAlpha))
            Return mixedColor.WithAlpha(CByte(finalAlpha))
        End Function

        ''' <summary>
        ''' Follows the same scheme as the fill resolver but is driven by the spec ring. All states
        ''' share one base colour, mixed from border neutrals and the brand highlight, and each
        ''' state has its own mix and opacity ramp. A state without a ramp, or a ring that is off or
        ''' transparent, returns the base border.
        ''' </summary>
        Private Shared Function ResolveRowBorderColor(baseBorder As SKColor, appTheme As IMASAppTheme, rowState As DRAVOLIOInteractionState, interactionSpec As DRAVOLIOVisualInteractionOverlaySpec) As SKColor
            If appTheme Is Nothing Then Return baseBorder
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then Return baseBorder

            Dim interactionColor As SKColor = interactionSpec.Ring
            Dim ringStrength As Single = ResolveRingStrength(interactionSpec)
            If ringStrength <= 0.0F Then Return baseBorder

            Dim stateBase As SKColor
            Dim mixAmount As Single
            Dim opacityScale As Single

            stateBase = ColorMath.Mix(
                ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Neutrals.BorderDefault, DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.BorderOuter, 0.42F),
                DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                0.12F)

            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    mixAmount = 0.26F + 0.44F * ringStrength
                    opacityScale = 0.18F + 0.5F * ringStrength

                Case DRAVOLIOInteractionState.Selected
                    mixAmount = 0.34F + 0.48F * ringStrength
                    opacityScale = 0.26F + 0.56F * ringStrength

                Case DRAVOLIOInteractionState.Pressed
                    mixAmount = 0.28F + 0.42F * ringStrength
                    opacityScale = 0.22F + 0.46F * ringStrength

                Case DRAVOLIOInteractionState.Disabled
                    mixAmount = 0.18F + 0.28F * ringStrength
                    opacityScale = 0.16F + 0.24F * ringStrength

                Case Else
                    Return baseBorder
            End Select

            mixAmount = PixelSnap.Clamp01(mixAmount)
            opacityScale = PixelSnap.Clamp01(opacityScale)

            Dim mixedColor As SKColor = ColorMath.Mix(stateBase, interactionColor, mixAmount)
            Dim finalAlpha As Integer = CInt(Math.Round(CDbl(interactionColor.Alpha) * opacityScale))
            finalAlpha = Math.Max(0, Math.Min(255, finalAlpha))
            Return mixedColor.WithAlpha(CByte(finalAlpha))
        End Function

        ''' <summary>
        ''' A missing text theme yields transparent text. With a theme present, Disabled rows take
        ''' the disabled text colour. Hovered, Selected and Pressed rows shift the normal colour
        ''' toward the ring colour, by up to 18, 28 and 14 percent at full ring strength. Every
        ''' other case returns the normal colour.
        ''' </summary>
        Private Shared Function ResolveTextColor(rowText As DRAVOLIOListRowTextTheme, appTheme As IMASAppTheme, rowState As DRAVOLIOInteractionState, interactionSpec As DRAVOLIOVisualInteractionOverlaySpec) As SKColor
            If rowText Is Nothing Then Return SKColors.Transparent
            If appTheme Is Nothing Then Return rowText.Normal
            If rowState = DRAVOLIOInteractionState.Disabled Then Return rowText.Disabled
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then Return rowText.Normal

            Dim interactionColor As SKColor = interactionSpec.Ring

            Dim ringStrength As Single = ResolveRingStrength(interactionSpec)
            If ringStrength <= 0.0F Then Return rowText.Normal

            Dim mix As Single
            Select Case rowState
                Case DRAVOLIOInteractionState.Hovered
                    mix = 0.18F * ringStrength
                Case DRAVOLIOInteractionState.Selected
                    mix = 0.28F * ringStrength
                Case DRAVOLIOInteractionState.Pressed
                    mix = 0.14F * ringStrength
                Case Else
                    mix = 0.0F
            End Select

            mix = PixelSnap.Clamp01(mix)
            If mix <= 0.0F Then Return rowText.Normal
            Return ColorMath.Mix(rowText.Normal, interactionColor, mix)
        End Function

        ''' <summary>
        ''' Maps the spec fill alpha to the range 0 to 1, so 128 becomes 0.502. Returns 0 when the
        ''' fill is off.
        ''' </summary>
        Private Shared Function ResolveFillStrength(interactionSpec As DRAVOLIOVisualInteractionOverlaySpec) As Single
            If Not interactionSpec.FillEnabled OrElse interactionSpec.Fill.Alpha = 0 Then Return 0.0F
            Return PixelSnap.Clamp01(interactionSpec.Fill.Alpha / 255.0F)
        End Function

        ''' <summary>
        ''' Same mapping for the ring alpha. The fill resolver, film, rim and text helpers all read
        ''' ring or fill strength through these two helpers.
        ''' </summary>
        Private Shared Function ResolveRingStrength(interactionSpec As DRAVOLIOVisualInteractionOverlaySpec) As Single
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then Return 0.0F
            Return PixelSnap.Clamp01(interactionSpec.Ring.Alpha / 255.0F)
        End Function

        ''' <summary>
        ''' Base film alphas per state, applied before scaling by fill strength. Any state not
        ''' listed gives 0, which suppresses the film.
        ''' </summary>
        Private Shared Function ResolveRowInteractionFilmAlpha(state As DRAVOLIOInteractionState) As Integer
            Select Case state
                Case DRAVOLIOInteractionState.Hovered
                    Return 72
                Case DRAVOLIOInteractionState.Selected
                    Return 96
                Case DRAVOLIOInteractionState.Pressed
                    Return 82
                Case DRAVOLIOInteractionState.Focused
                    Return 70
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Only marks the painter as disposed. Each SKPaint is already disposed by the Using block
        ''' that creates it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub

    End Class

End Namespace
