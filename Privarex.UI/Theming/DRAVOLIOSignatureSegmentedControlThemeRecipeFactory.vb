' Builds the segmented control theme recipe from the foundation's brand, neutral, text and surface
' colors. Create requires all four sub-themes, then derives the track, indicator and text parts
' independently and passes them to SegmentedControlThemeRecipe in that order.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureSegmentedControlThemeRecipeFactory
    Friend Shared Function Create(foundation As IMASThemeFoundation) As SegmentedControlThemeRecipe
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

        ' The track takes ten positional values: four blended colors, a byte, a white/highlight
        ' blend, another byte and three floats. CByte makes the two counts Byte values at the call
        ' site.
        Dim trackTheme As New DRAVOLIOSegmentedControlTrackTheme(
            Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandHighlight, 0.18F),
            Values.ColorMath.Mix(surface.SurfaceBot, brand.BrandPrimarySoft, 0.12F),
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.12F), 35F),
            Values.ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.22F),
            CByte(22),
            Values.ColorMath.Mix(SkiaSharp.SKColors.White, brand.BrandHighlight, 0.12F),
            CByte(18),
            0.34F,
            0.07F,
            0.84F
        )

        ' Both indicator colors are based on brand colors; only the second is lightly blended with
        ' SurfaceMid, at weight 0.08.
        Dim indicatorTheme As New DRAVOLIOSegmentedControlIndicatorTheme(
            Values.ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.22F),
            Values.ColorMath.Mix(brand.BrandPrimaryStrong, surface.SurfaceMid, 0.08F)
        )

        ' The first text color is PrimaryText tinted with BrandPrimary at 0.08 and given alpha
        ' 196. The second passes OnBrandPrimaryStrongText through unchanged.
        Dim textTheme As New DRAVOLIOSegmentedControlTextTheme(
            Values.ColorMath.WithAlpha(Values.ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimary, 0.08F), 196F),
            textColors.OnBrandPrimaryStrongText
        )

        Return New SegmentedControlThemeRecipe(
            trackTheme,
            indicatorTheme,
            textTheme
        )
    End Function
End Class
End Namespace
