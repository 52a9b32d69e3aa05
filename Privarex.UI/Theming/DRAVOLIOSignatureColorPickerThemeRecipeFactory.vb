' Derives the color picker's theme recipe from a theme foundation in a single pass. Create first
' checks that the brand, neutral, semantic, text and surface palettes all exist. It then builds
' seven sub-themes and passes them to ColorPickerThemeRecipe in a fixed positional order. The
' surface, preview, slot and text parts blend foundation colors and apply set alpha values. The
' gradient surface, marker and swatch parts use only white and black at fixed alphas, so they are
' the same under every foundation.
Option Strict On
Option Explicit On

Imports Privarex.UI.Values

Namespace Theming

Friend NotInheritable Class DRAVOLIOSignatureColorPickerThemeRecipeFactory

    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As ColorPickerThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand = foundation.Brand
        Dim neutrals = foundation.Neutrals
        Dim semantics = foundation.Semantics
        Dim textColors = foundation.TextColors
        Dim surface = foundation.Surface

        ' All five palettes are checked up front, so a missing one fails with a named message
        ' before any color is built.
        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If semantics Is Nothing Then Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
        If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        ' The picker surface starts from the Disabled semantic color mixed with Surface0 at 0.14.
        ' It then gets alpha 118 out of 255, roughly 46% opacity.
        Dim surfaceTheme = New DRAVOLIOColorPickerSurfaceTheme(
            ColorMath.WithAlpha(ColorMath.Mix(semantics.Disabled, neutrals.Surface0, 0.14F), 118)
        )
        Dim previewTheme = New DRAVOLIOColorPickerPreviewTheme(
            ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderOuter, brand.BrandPrimarySoft, 0.14F), 0.04F), 102),
            ColorMath.WithAlpha(ColorMath.Mix(neutrals.MetallicSoft, SkiaSharp.SKColors.White, 0.32F), 54)
        )
        ' Builds five slot colors, each a blend of brand and surface colors with its own alpha
        ' between 30 and 112. The argument order must match the slot theme constructor.
        Dim slotTheme = New DRAVOLIOColorPickerSlotTheme(
            ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.08F), 0.04F), 42),
            ColorMath.WithAlpha(ColorMath.Mix(brand.BrandPrimarySoft, surface.SurfaceTop, 0.24F), CByte(44)),
            ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, neutrals.BorderDefault, 0.22F), 92),
            ColorMath.WithAlpha(ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.18F), CByte(112)),
            ColorMath.WithAlpha(ColorMath.Mix(neutrals.MetallicSoft, SkiaSharp.SKColors.White, 0.18F), CByte(30))
        )
        ' Primary label text is nudged 0.05 toward BorderStrong and slightly desaturated. Disabled
        ' text passes through unchanged.
        Dim textTheme = New DRAVOLIOColorPickerTextTheme(
            ColorMath.Desaturate(ColorMath.Mix(textColors.PrimaryText, neutrals.BorderStrong, 0.05F), 0.03F),
            textColors.DisabledText
        )
        ' These are fixed translucent white and black overlays, independent of the foundation,
        ' with alphas from 8 to 72.
        Dim gradientSurfaceTheme = New DRAVOLIOColorPickerGradientSurfaceTheme(
            SkiaSharp.SKColors.White.WithAlpha(CByte(48)),
            SkiaSharp.SKColors.Black.WithAlpha(CByte(34)),
            SkiaSharp.SKColors.White.WithAlpha(CByte(72)),
            SkiaSharp.SKColors.White.WithAlpha(CByte(34)),
            SkiaSharp.SKColors.White.WithAlpha(CByte(8)),
            SkiaSharp.SKColors.Black.WithAlpha(CByte(22))
        )
        Dim markerTheme = New DRAVOLIOColorPickerMarkerTheme(
            SkiaSharp.SKColors.Black.WithAlpha(CByte(145)),
            SkiaSharp.SKColors.White.WithAlpha(CByte(245)),
            SkiaSharp.SKColors.Black.WithAlpha(CByte(135)),
            SkiaSharp.SKColors.White.WithAlpha(CByte(245))
        )
        Dim swatchTheme = New DRAVOLIOColorPickerSwatchTheme(
            SkiaSharp.SKColors.Black.WithAlpha(CByte(58)),
            SkiaSharp.SKColors.White.WithAlpha(CByte(32))
        )

        ' Arguments are positional and must match ColorPickerThemeRecipe's constructor order.
        Return New ColorPickerThemeRecipe(
            surfaceTheme,
            previewTheme,
            slotTheme,
            textTheme,
            gradientSurfaceTheme,
            markerTheme,
            swatchTheme
        )
    End Function

End Class

End Namespace
