' Builds the tab control theme recipe from the foundation's brand, neutral, text and surface
' colors. Create checks all four sub-themes, then derives the strip and item backgrounds by
' blending surface tones and passing most of them through ConstrainPerceptual. Navigation and text
' colors come straight from the text colors. The four parts go to TabThemeRecipe in positional
' order.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureTabThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As TabThemeRecipe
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

        ' The first two strip colors go through ConstrainPerceptual. The top one uses the bounds
        ' 0.9, 0.98, 0.004, 0.02, the same four values as the first item color below. The rest are
        ' literals (28, white, 18, three floats), and the border blend comes last.
        Dim stripTheme As New DRAVOLIOTabStripTheme(
            ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.16F), 0.9F, 0.98F, 0.004F, 0.02F),
            ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(surface.SurfaceMid, neutrals.Surface1, 0.14F), 0.84F, 0.94F, 0.006F, 0.024F),
            Values.ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.06F),
            28,
            SkiaSharp.SKColors.White,
            18,
            0.26F,
            0.032F,
            0.985F,
            Values.ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.32F)
        )

        ' The item part has a similar shape to the strip, but its border blend comes third and its
        ' argument list ends with the floats. Its second color uses tighter bounds (0.82–0.92)
        ' than the strip's (0.84–0.94).
        Dim itemTheme As New DRAVOLIOTabItemTheme(
            ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.12F), 0.9F, 0.98F, 0.004F, 0.02F),
            ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.1F), 0.82F, 0.92F, 0.006F, 0.024F),
            Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.22F),
            Values.ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.08F),
            24,
            SkiaSharp.SKColors.White,
            18,
            0.28F,
            0.03F,
            0.985F
        )

        ' Navigation and normal text both use PrimaryText, and disabled text passes DisabledText
        ' through.
        Dim navTheme As New DRAVOLIOTabNavTheme(
            textColors.PrimaryText
        )

        Dim textTheme As New DRAVOLIOTabTextTheme(
            textColors.PrimaryText,
            textColors.DisabledText
        )

        Return New TabThemeRecipe(
            stripTheme,
            itemTheme,
            navTheme,
            textTheme
        )
    End Function
End Class
End Namespace
