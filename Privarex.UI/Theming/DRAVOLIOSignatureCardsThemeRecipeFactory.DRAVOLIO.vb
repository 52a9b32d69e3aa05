' Builds a cards theme recipe of two palettes, primary and subtle, by blending the foundation's
' base surface colours with brand silver and highlight tones. The method first checks the
' foundation and three of its sub-themes. It then derives a few intermediate tints per palette and
' mixes each surface band with one of them. Each palette passes eleven colours and three numbers
' to CardVisualPalette by position.
Imports Privarex.UI.Values

Namespace Theming

    Friend NotInheritable Class DRAVOLIOSignatureCardsThemeRecipeFactory

        ''' <summary>
        ''' A null foundation throws ArgumentNullException. A missing Brand, Neutrals or Surface
        ''' throws InvalidOperationException, checked in that order, so the first missing one is
        ''' named.
        ''' </summary>
        Friend Shared Function Create(foundation As IMASThemeFoundation) As CardsThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim baseSurface As IMASFoundationSurfaceTheme = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            If baseSurface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' DRAVOLIO Default / primary stay intentionally closest to the foundation cards family.
            Dim primaryMixWeight As Single = 0.09F
            ' The intermediate tints must be computed first, because primaryCardCool is mixed from
            ' primaryCardSilver and the surface bands below mix with these. The top, mid and
            ' bottom bands use weights 0.09, 0.22 and 0.3.
            Dim primaryCardTint As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, baseSurface.BackgroundColdTint, 0.42F)
            Dim primaryCardSilver As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandHighlight, brand.BrandSilver, 0.58F)
            Dim primaryCardCool As SkiaSharp.SKColor = ColorMath.Mix(primaryCardSilver, brand.BrandSilverSoft, 0.34F)
            Dim primaryTop As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.SurfaceTop, primaryCardTint, primaryMixWeight)
            Dim primaryMid As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.SurfaceMid, primaryCardSilver, 0.22F)
            Dim primaryBottom As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.SurfaceBot, primaryCardCool, 0.3F)
            Dim primaryHighlightTint As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, brand.BrandHighlight, 0.22F)
            Dim primaryShadow As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.ShadowBase, brand.BrandSilver, 0.08F)
            Dim primaryWash As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.MaterialWash, primaryCardTint, 0.16F)
            Dim primaryOuter As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.BorderOuter, brand.BrandSilverSoft, 0.12F)
            ' The inner border, cold shadow and cold tint pass through from the base surface
            ' unchanged.
            Dim primaryInner As SkiaSharp.SKColor = baseSurface.BorderInner
            Dim primaryColdShadow As SkiaSharp.SKColor = baseSurface.ShadowBase
            Dim primaryColdTint As SkiaSharp.SKColor = baseSurface.BackgroundColdTint
            ' Nested mix: BrandHighlight is first mixed with the cold tint at weight 0.4, then
            ' BrandSilverSoft is mixed with that result at weight 0.3.
            Dim primaryHover As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, ColorMath.Mix(brand.BrandHighlight, primaryColdTint, 0.4F), 0.3F)
            ' The three trailing numbers are 0.05, 0.13 and 0.18 here, against 0, 0.015 and 0.025
            ' for the subtle palette, and their order must match CardVisualPalette's parameters.
            Dim primaryPalette As New CardVisualPalette(
                primaryTop,
                primaryMid,
                primaryBottom,
                primaryHighlightTint,
                primaryShadow,
                primaryWash,
                primaryOuter,
                primaryInner,
                primaryColdShadow,
                primaryColdTint,
                primaryHover,
                0.05F,
                0.13F,
                0.18F)

            ' Subtle should read hollow/frosted, not darker than the base surface.
            Dim subtleCardTint As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, baseSurface.BackgroundColdTint, 0.72F)
            ' The subtle intermediates lean further on BackgroundColdTint than the primary ones,
            ' 0.72 against 0.42 for the card tint. The bands use larger weights: 0.18, 0.46 and
            ' 0.58.
            Dim subtleCardSilver As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilver, baseSurface.BackgroundColdTint, 0.56F)
            Dim subtleCardShadow As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, baseSurface.ShadowBase, 0.22F)
            Dim subtleTop As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.SurfaceTop, subtleCardTint, 0.18F)
            Dim subtleMid As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.SurfaceMid, subtleCardSilver, 0.46F)
            Dim subtleBottom As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.SurfaceBot, subtleCardShadow, 0.58F)
            Dim subtleHighlightTint As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, baseSurface.BackgroundColdTint, 0.64F)
            Dim subtleShadow As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.ShadowBase, brand.BrandSilver, 0.11F)
            Dim subtleWash As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.MaterialWash, brand.BrandSilverSoft, 0.3F)
            Dim subtleOuter As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.BorderOuter, brand.BrandSilverSoft, 0.14F)
            ' Unlike the primary palette, which keeps BorderInner as it is, the subtle inner
            ' border is mixed with BrandSilverSoft.
            Dim subtleInner As SkiaSharp.SKColor = ColorMath.Mix(baseSurface.BorderInner, brand.BrandSilverSoft, 0.18F)
            Dim subtleColdShadow As SkiaSharp.SKColor = baseSurface.ShadowBase
            Dim subtleColdTint As SkiaSharp.SKColor = baseSurface.BackgroundColdTint
            Dim subtleHover As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, subtleColdTint, 0.86F)
            Dim subtlePalette As New CardVisualPalette(
                subtleTop,
                subtleMid,
                subtleBottom,
                subtleHighlightTint,
                subtleShadow,
                subtleWash,
                subtleOuter,
                subtleInner,
                subtleColdShadow,
                subtleColdTint,
                subtleHover,
                0.0F,
                0.015F,
                0.025F)

            ' Passed by position, primary first and subtle second.
            Return New CardsThemeRecipe(primaryPalette, subtlePalette)
        End Function

    End Class

End Namespace
