' Builds the group box theme recipe from a theme foundation. Create checks the four palettes it
' reads, then assembles the surface, title plate, text and separator themes. All three title plate
' states (collapsed, expanded, highlighted) go through one helper, BuildTitlePlateVisual, which
' turns per-state alpha and mix numbers into enabled and disabled color sets. From collapsed to
' highlighted, the shadow and border alphas and the white and cold-tint mix weights grow, while
' the mid mix shrinks.
Option Strict On
Option Explicit On

Imports Privarex.UI.Values

Namespace Theming

Friend NotInheritable Class DRAVOLIOSignatureGroupBoxThemeRecipeFactory

    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As GroupBoxThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand = foundation.Brand
        Dim neutrals = foundation.Neutrals
        Dim text = foundation.TextColors
        Dim surface = foundation.Surface

        ' Each palette is checked up front so a missing one fails with a named message.
        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If text Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        Dim surfaces = New DRAVOLIOGroupBoxSurfaceTheme(
            surface.SurfaceTop,
            surface.SurfaceMid,
            surface.SurfaceBot,
            0.74F
        )
        ' After the surface and the integer come the enabled/disabled shadow, outer and inner
        ' alphas, then the white, mid and cold-tint mix weights. Collapsed passes 0.0 white, so
        ' its top fill is just SurfaceTop mixed 0.28 toward SurfaceMid.
        Dim collapsed = BuildTitlePlateVisual(surface, 0, CByte(10), CByte(5), CByte(82), CByte(40), CByte(42), CByte(20), 0.0F, 0.28F, 0.05F)
        Dim expanded = BuildTitlePlateVisual(surface, 1, CByte(18), CByte(8), CByte(120), CByte(60), CByte(62), CByte(28), 0.04F, 0.22F, 0.08F)
        Dim highlighted = BuildTitlePlateVisual(surface, 2, CByte(24), CByte(10), CByte(142), CByte(68), CByte(78), CByte(34), 0.08F, 0.18F, 0.12F)
        Dim titlePlates = New DRAVOLIOGroupBoxTitlePlateTheme(collapsed, expanded, highlighted)
        ' Label colors keep their hue but take fixed alphas: 245 for primary text and 140 for
        ' disabled text.
        Dim textTheme = New DRAVOLIOGroupBoxTextTheme(ColorMath.WithAlpha(text.PrimaryText, 245), ColorMath.WithAlpha(text.DisabledText, 140))
        ' Both separators use BorderOuter. The second one's alpha, Math.Max(4, 9), evaluates to 9,
        ' half of the first one's 18.
        Dim separators = New DRAVOLIOGroupBoxSeparatorTheme(
            ColorMath.WithAlpha(surface.BorderOuter, CByte(18)),
            ColorMath.WithAlpha(surface.BorderOuter, CByte(Math.Max(4, 9)))
        )

        Return New GroupBoxThemeRecipe(surfaces, titlePlates, textTheme, separators)
    End Function

    ''' <summary>
    ''' Turns one state's numbers into a ten-color visual. The top fill is SurfaceTop mixed toward
    ''' SurfaceMid, optionally lightened with white. The bottom fill is SurfaceMid mixed toward
    ''' BackgroundColdTint. Enabled and disabled variants share these fills and differ only in
    ''' alpha: top 255 vs 190, bottom 248 vs 178.
    ''' </summary>
    Private Shared Function BuildTitlePlateVisual(surface As IMASFoundationSurfaceTheme, strength As Integer, enabledShadowAlpha As Byte, disabledShadowAlpha As Byte, enabledOuterAlpha As Byte, disabledOuterAlpha As Byte, enabledInnerAlpha As Byte, disabledInnerAlpha As Byte, topMixWhite As Single, topMixMid As Single, bottomColdMix As Single) As GroupBoxTitlePlateVisualTheme
        Dim topFill = ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, topMixMid)
        ' The white mix is skipped when its weight is not positive. For example, expanded mixes
        ' its top fill 0.04 toward white, while collapsed leaves it as is.
        If topMixWhite > 0.0F Then
            topFill = ColorMath.Mix(topFill, SkiaSharp.SKColors.White, topMixWhite)
        End If
        Dim enabledTop = ColorMath.WithAlpha(topFill, 255)
        Dim disabledTop = ColorMath.WithAlpha(topFill, 190)
        Dim bottomFill = ColorMath.Mix(surface.SurfaceMid, surface.BackgroundColdTint, bottomColdMix)
        Dim enabledBottom = ColorMath.WithAlpha(bottomFill, 248)
        Dim disabledBottom = ColorMath.WithAlpha(bottomFill, 178)
        Return New GroupBoxTitlePlateVisualTheme(
            ColorMath.WithAlpha(surface.ShadowBase, enabledShadowAlpha),
            enabledTop,
            enabledBottom,
            ColorMath.WithAlpha(surface.BorderOuter, enabledOuterAlpha),
            ColorMath.WithAlpha(surface.BorderInner, enabledInnerAlpha),
            ColorMath.WithAlpha(surface.ShadowBase, disabledShadowAlpha),
            disabledTop,
            disabledBottom,
            ColorMath.WithAlpha(surface.BorderOuter, disabledOuterAlpha),
            ColorMath.WithAlpha(surface.BorderInner, disabledInnerAlpha)
        )
    End Function

End Class

End Namespace
