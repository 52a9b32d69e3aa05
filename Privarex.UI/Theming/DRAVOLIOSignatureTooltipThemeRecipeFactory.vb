' Derives a TooltipThemeRecipe from a theme foundation. Create checks the foundation and the four
' parts it uses, then builds three surface tones from foundation surfaces nudged toward the brand
' silver colors. Border, gloss, seam and shadow colors are then derived partly from those tones
' and from each other, so the statement order matters. Every color passes through
' ThemeColorStyling.ConstrainPerceptual with its own four bounds, and several get a fixed alpha
' last. Only the primary text color is used for the text theme.
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace Theming
    Friend NotInheritable Class DRAVOLIOSignatureTooltipThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IMASThemeFoundation) As TooltipThemeRecipe

            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim textColors = foundation.TextColors
            Dim surface = foundation.Surface

            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' Build a neutral silver tooltip surface guided softly by the brand silver ramp.
            Dim SurfaceTop = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(
                ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.22F),
                brand.BrandSilverSoft,
                0.08F),
                0.92F, 0.98F, 0.006F, 0.022F)
            ' The nesting runs inside out: mix with a neutral, move toward a brand silver, then
            ' constrain. SurfaceBot repeats this with different weights and bounds, and uses
            ' BrandSilver instead of BrandSilverSoft.
            Dim SurfaceMid = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(
                ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.16F),
                brand.BrandSilverSoft,
                0.08F),
                0.88F, 0.95F, 0.008F, 0.024F)
            Dim SurfaceBot = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(
                ColorMath.Mix(surface.SurfaceBot, neutrals.Surface2, 0.12F),
                brand.BrandSilver,
                0.06F),
                0.82F, 0.9F, 0.008F, 0.024F)
            ' The alpha of 14 is set last, after the perceptual constraint, rather than being
            ' passed through it.
            Dim MaterialWash = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(
                surface.MaterialWash,
                brand.BrandSilverSoft,
                0.1F),
                0.9F, 0.965F, 0.004F, 0.018F),
                14)

            Dim BorderOuter = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.18F),
                0.68F, 0.8F, 0.01F, 0.028F),
                34)
            ' This line depends on SurfaceTop being computed above, so it must stay after that
            ' line.
            Dim BorderInner = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(surface.BorderInner, SurfaceTop, 0.14F),
                0.84F, 0.94F, 0.004F, 0.018F),
                12)
            Dim GlossTop = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(surface.BorderInner, SKColors.White, 0.16F),
                0.88F, 0.97F, 0.004F, 0.018F),
                26)

            ' The seam colors reuse the constrained surface tones: SeamGlow comes from SurfaceTop,
            ' SeamShadow from SurfaceMid, and SeamLine from both SurfaceMid and SurfaceBot. Unlike
            ' the other two, SeamLine keeps whatever alpha the chain produces.
            Dim SeamGlow = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(SurfaceTop, SKColors.White, 0.12F),
                0.94F, 0.99F, 0.004F, 0.018F),
                14)
            Dim SeamShadow = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(SurfaceMid, SKColors.White, 0.08F),
                0.9F, 0.97F, 0.004F, 0.018F),
                8)
            Dim SeamLine = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(SurfaceMid, SurfaceBot, 0.18F),
                0.82F, 0.93F, 0.008F, 0.024F)

            ' Mixes BorderOuter and BorderInner after their alphas of 34 and 12 were applied, so
            ' the reduced-alpha colors are the inputs here, before alpha 60 is set.
            Dim ShadowDepth = ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                ColorMath.Mix(BorderOuter, BorderInner, 0.4F),
                0.7F, 0.88F, 0.006F, 0.02F),
                60)

            ' The eleven colors are passed by position, so this order must match the
            ' DRAVOLIOTooltipSurfaceTheme constructor parameters.
            Dim surfaceTheme = New DRAVOLIOTooltipSurfaceTheme(
                SurfaceTop,
                SurfaceMid,
                SurfaceBot,
                MaterialWash,
                BorderOuter,
                BorderInner,
                GlossTop,
                SeamGlow,
                SeamShadow,
                SeamLine,
                ShadowDepth)

            Dim textTheme = New DRAVOLIOTooltipTextTheme(
                textColors.PrimaryText)

            Return New TooltipThemeRecipe(
                surfaceTheme,
                textTheme)

        End Function

    End Class
End Namespace
