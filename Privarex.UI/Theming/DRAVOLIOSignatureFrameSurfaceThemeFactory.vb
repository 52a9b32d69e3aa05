' Derives the frame surface theme, fourteen colors for a framed panel, from a theme foundation's
' brand, neutral and surface palettes. Most colors follow one pipeline. Two foundation colors are
' mixed, the result is shifted toward a third in perceptual LCH space, and
' ThemeColorStyling.ConstrainPerceptual clamps it into a narrow lightness and chroma band. Overlay
' colors then get a fixed alpha. The clamps keep each result inside its own band whatever the
' foundation supplies. fieldShelf is built from the derived topLift, so the order of computation
' matters.
Option Strict On
Option Explicit On

Namespace Theming

Friend NotInheritable Class DRAVOLIOSignatureFrameSurfaceThemeFactory

    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As DRAVOLIOFrameSurfaceTheme
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand = foundation.Brand
        Dim neutrals = foundation.Neutrals
        Dim surface = foundation.Surface

        ' The three palettes are checked before any color is read, so a missing one fails with a
        ' named message.
        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        ' Example of the pipeline: Surface0 is mixed 0.34 with BrandSilverSoft, moved 0.18 toward
        ' MaterialWash in LCH, then clamped to lightness 0.90–0.965 and chroma 0.01–0.026.
        Dim outerTopLift = ThemeColorStyling.ConstrainPerceptual(Privarex.UI.Values.ColorMath.TowardPerceptualLch(Privarex.UI.Values.ColorMath.Mix(neutrals.Surface0, brand.BrandSilverSoft, 0.34F), surface.MaterialWash, 0.18F), 0.90F, 0.965F, 0.01F, 0.026F)
        Dim topLift = ThemeColorStyling.ConstrainPerceptual(Privarex.UI.Values.ColorMath.TowardPerceptualLch(Privarex.UI.Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.22F), surface.BackgroundColdTint, 0.12F), 0.92F, 0.975F, 0.01F, 0.024F)
        ' The three gradient stops have lightness bands that shift downward: top lift 0.92–0.975,
        ' mid 0.87–0.94, bottom 0.83–0.91. Each stop's ceiling therefore sits below the one above
        ' it.
        Dim midAnchor = ThemeColorStyling.ConstrainPerceptual(Privarex.UI.Values.ColorMath.TowardPerceptualLch(Privarex.UI.Values.ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.18F), brand.BrandSilverSoft, 0.1F), 0.87F, 0.94F, 0.012F, 0.028F)
        Dim bottomAnchor = ThemeColorStyling.ConstrainPerceptual(Privarex.UI.Values.ColorMath.TowardPerceptualLch(Privarex.UI.Values.ColorMath.Mix(surface.SurfaceBot, brand.BrandSilver, 0.18F), brand.BrandPrimarySoft, 0.04F), 0.83F, 0.91F, 0.012F, 0.028F)
        ' Overlays are clamped first and given their alpha last (92 here). The final alpha is
        ' therefore the fixed number whatever the clamp does to the color.
        Dim materialWash = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.16F),
                0.9F, 0.96F, 0.01F, 0.024F),
            92)
        Dim concaveMaterialWash = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandPrimarySoft, 0.08F),
                0.9F, 0.97F, 0.012F, 0.03F),
            58)
        Dim separatorHairline = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.TowardPerceptualLch(Privarex.UI.Values.ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F), brand.BrandSilver, 0.12F),
                0.7F, 0.82F, 0.016F, 0.034F),
            82)
        Dim separatorLowlight = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.TowardPerceptualLch(Privarex.UI.Values.ColorMath.Mix(surface.BorderInner, brand.BrandHighlight, 0.14F), surface.SurfaceTop, 0.06F),
                0.86F, 0.94F, 0.012F, 0.024F),
            52)
        ' The two inner shadows skip the LCH shift. They differ only in mix weight (0.08 vs 0.10),
        ' clamp band and alpha (96 vs 48).
        Dim innerShadow = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.08F),
                0.7F, 0.8F, 0.012F, 0.026F),
            96)
        Dim secondaryInnerShadow = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.1F),
                0.72F, 0.84F, 0.014F, 0.03F),
            48)
        Dim fieldGlowHighlight = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.18F),
                0.8F, 0.9F, 0.016F, 0.038F),
            56)
        ' Derived from topLift rather than a raw foundation color, so any change to topLift's
        ' recipe carries into the shelf. It must stay below topLift's declaration.
        Dim fieldShelf = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.Mix(topLift, brand.BrandSilverSoft, 0.22F),
                0.94F, 0.985F, 0.008F, 0.022F),
            74)
        Dim borderBacklight = Privarex.UI.Values.ColorMath.WithAlpha(
            ThemeColorStyling.ConstrainPerceptual(
                Privarex.UI.Values.ColorMath.Mix(neutrals.MetallicEdge, surface.ShadowBase, 0.18F),
                0.54F, 0.72F, 0.014F, 0.03F),
            28)

        ' ShadowBase passes straight through from the surface palette without clamping. The order
        ' of the fourteen arguments must match the constructor.
        Return New DRAVOLIOFrameSurfaceTheme(
            outerTopLift,
            innerShadow,
            secondaryInnerShadow,
            topLift,
            midAnchor,
            bottomAnchor,
            materialWash,
            concaveMaterialWash,
            separatorHairline,
            separatorLowlight,
            surface.ShadowBase,
            fieldGlowHighlight,
            fieldShelf,
            borderBacklight
        )
    End Function

End Class

End Namespace
