' Builds the list-control recipe from a theme foundation by blending colours from the brand,
' neutral and surface sub-themes. Where used, TowardPerceptualLch shifts each result,
' ThemeColorStyling.ConstrainPerceptual clamps it, and overlay colours then get a fixed alpha.
' Create derives the backgrounds first because innerHighlight is computed from bgActive. It then
' packs fourteen colours into the list surface theme and adds fully transparent row surfaces and
' pass-through row text. No state is kept between calls.
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Theming
    Friend NotInheritable Class DRAVOLIOSignatureListThemeRecipeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only Brand, Neutrals, TextColors and Surface are read and checked, so a foundation whose
        ''' Semantics or Interaction is Nothing is still accepted here.
        ''' </summary>
        Friend Shared Function Create(foundation As IMASThemeFoundation) As ListThemeRecipe
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface
            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' Each background follows the same pipeline: Mix two foundation colours, move the
            ' result toward a third with TowardPerceptualLch, then pass it to ConstrainPerceptual
            ' with two ascending pairs of bounds that differ per state.
            Dim bgNormal As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(ColorMath.Mix(neutrals.Surface0, brand.BrandSilverSoft, 0.34F), surface.MaterialWash, 0.18F),
                0.9F,
                0.965F,
                0.01F,
                0.026F)
            ' bgActive is reused below as the base of innerHighlight, so it must stay computed
            ' before that line.
            Dim bgActive As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.22F), surface.BackgroundColdTint, 0.12F),
                0.92F,
                0.975F,
                0.01F,
                0.024F)
            Dim bgHover As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.18F), brand.BrandSilverSoft, 0.1F),
                0.87F,
                0.94F,
                0.012F,
                0.028F)
            Dim bgPressed As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, brand.BrandSilver, 0.18F), brand.BrandPrimarySoft, 0.04F),
                0.83F,
                0.91F,
                0.012F,
                0.028F)
            ' The gradient colours skip the initial Mix and start from a single surface colour.
            ' The constrained result then has its alpha replaced: 92 for active, 58 for hover.
            Dim bgActiveGradient As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.16F),
                    0.9F, 0.96F, 0.01F, 0.024F),
                92)
            Dim bgHoverGradient As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandPrimarySoft, 0.08F),
                    0.9F, 0.97F, 0.012F, 0.03F),
                58)
            Dim borderOuter As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F), brand.BrandSilver, 0.12F),
                    0.7F, 0.82F, 0.016F, 0.034F),
                82)
            Dim borderInner As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.BorderInner, brand.BrandHighlight, 0.14F), surface.SurfaceTop, 0.06F),
                    0.86F, 0.94F, 0.012F, 0.024F),
                52)
            ' border and separator start from the same BorderDefault and BrandSilver blend. They
            ' differ only in blend factor (0.08 vs 0.1), constraint bounds and alpha (96 vs 48).
            Dim border As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.08F),
                    0.7F, 0.8F, 0.012F, 0.026F),
                96)
            Dim separator As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.1F),
                    0.72F, 0.84F, 0.014F, 0.03F),
                48)
            Dim highlight As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.18F),
                    0.8F, 0.9F, 0.016F, 0.038F),
                56)
            Dim innerHighlight As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.Mix(bgActive, brand.BrandSilverSoft, 0.22F),
                    0.94F, 0.985F, 0.008F, 0.022F),
                74)
            ' This constrained shadow at alpha 28 is separate from the raw surface.ShadowBase,
            ' which is also handed unchanged to the surface theme.
            Dim shadow As SKColor = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.Mix(neutrals.MetallicEdge, surface.ShadowBase, 0.18F),
                    0.54F, 0.72F, 0.014F, 0.03F),
                28)

            ' Arguments are positional and must stay in the order the DRAVOLIOListSurfaceTheme
            ' constructor expects.
            Dim surface3D As New DRAVOLIOListSurfaceTheme(
                bgNormal,
                border,
                separator,
                bgActive,
                bgHover,
                bgPressed,
                bgActiveGradient,
                bgHoverGradient,
                borderOuter,
                borderInner,
                surface.ShadowBase,
                highlight,
                innerHighlight,
                shadow)

            ' Both row surface colours are SKColors.Transparent, so this recipe gives rows no fill
            ' of their own.
            Dim rowSurface3D As New DRAVOLIOListRowSurfaceTheme(
                SKColors.Transparent,
                SKColors.Transparent)

            ' Row text uses the foundation's primary and disabled text colours without adjustment.
            Dim rowText3D As New DRAVOLIOListRowTextTheme(
                textColors.PrimaryText,
                textColors.DisabledText)

            Return New ListThemeRecipe(
                surface3D,
                rowSurface3D,
                rowText3D)
        End Function
    End Class
End Namespace
