' Builds the selector item theme recipe from the foundation's brand, neutral, text and surface
' colors. After checking all four sub-themes, Create builds title, core, chip and badge parts from
' independent two-color blends, some given fixed alphas. It returns them to
' SelectorItemThemeRecipe in that order. No part reads another, so each can be edited on its own.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureSelectorItemThemeRecipeFactory
    Friend Shared Function Create(foundation As IMASThemeFoundation) As SelectorItemThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IMASBrandTheme = foundation.Brand
        Dim neutrals As IMASNeutralTheme = foundation.Neutrals
        Dim textColors As IMASTextColorTheme = foundation.TextColors
        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' The title text is PrimaryText pulled toward BrandPrimary at 0.34. The second title color
        ' is a BrandHighlight/BorderDefault blend given alpha 78.
        Dim titleTheme As New DRAVOLIOSelectorItemTitleTheme(
            Values.ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimary, 0.34F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(brand.BrandHighlight, neutrals.BorderDefault, 0.34F), 78F)
        )

        ' The core part takes seven colors, and PrimaryText in third place is the only one passed
        ' through unblended. The SecondaryText blend at weight 0.58 is the heaviest brand tint in
        ' this file.
        Dim coreTheme As New DRAVOLIOSelectorItemCoreTheme(
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderSubtle, brand.BrandHighlight, 0.22F), 64F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.14F), 76F),
            textColors.PrimaryText,
            Values.ColorMath.Mix(textColors.SecondaryText, brand.BrandPrimary, 0.58F),
            Values.ColorMath.Mix(brand.BrandHighlight, SkiaSharp.SKColors.White, 0.34F),
            Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.52F),
            Values.ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.34F)
        )

        ' This chip part follows the same ten-argument pattern as the segmented control track:
        ' four colors, a byte, a white blend, a byte and three floats. Here BrandSilverSoft takes
        ' part in the first and sixth colors.
        Dim tooltipTheme As New DRAVOLIOSelectorItemChipTheme(
            Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.3F),
            Values.ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.18F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandHighlight, 0.26F), 126F),
            Values.ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.18F),
            CByte(24),
            Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandSilverSoft, 0.16F),
            CByte(22),
            0.31F,
            0.072F,
            0.84F
        )

        ' The badge fill blends SurfaceBot with BrandPrimarySoft, and its text is PrimaryText
        ' tinted with BrandPrimaryStrong at 0.12.
        Dim badgeTheme As New DRAVOLIOSelectorItemBadgeTheme(
            Values.ColorMath.Mix(surface.SurfaceBot, brand.BrandPrimarySoft, 0.16F),
            Values.ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimaryStrong, 0.12F)
        )

        Return New SelectorItemThemeRecipe(
            titleTheme,
            coreTheme,
            tooltipTheme,
            badgeTheme
        )
    End Function
End Class
End Namespace
