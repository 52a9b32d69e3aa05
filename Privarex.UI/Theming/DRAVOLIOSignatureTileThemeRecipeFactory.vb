' Builds the tile theme recipe from the foundation's brand, neutral, text and surface colors.
' Create checks all four sub-themes, then builds the surface, text and icon parts. The surface
' colors are blends given fixed alphas, while the text colors come straight from the foundation
' and only one icon color is blended.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureTileThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As TileThemeRecipe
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

        ' Alpha is set here with SkiaSharp's SKColor.WithAlpha rather than ColorMath.WithAlpha, so
        ' each value is a byte out of 255. The three fills are nearly opaque (239, 248, 242), and
        ' the four edge colors are faint (30, 34, 40, 24).
        Dim surfaceTheme As New DRAVOLIOTileSurfaceTheme(
            Values.ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.12F).WithAlpha(239),
            Values.ColorMath.Mix(surface.SurfaceMid, neutrals.Surface0, 0.18F).WithAlpha(248),
            Values.ColorMath.Mix(surface.SurfaceBot, neutrals.Surface0, 0.1F).WithAlpha(242),
            Values.ColorMath.Mix(surface.BorderOuter, brand.BrandSilver, 0.18F).WithAlpha(30),
            Values.ColorMath.Mix(surface.BorderInner, SkiaSharp.SKColors.White, 0.08F).WithAlpha(34),
            Values.ColorMath.Mix(SkiaSharp.SKColors.White, surface.SurfaceTop, 0.12F).WithAlpha(40),
            Values.ColorMath.Mix(surface.BorderInner, SkiaSharp.SKColors.Black, 0.16F).WithAlpha(24)
        )

        ' The primary, muted and disabled text colors pass through unchanged.
        Dim textTheme As New DRAVOLIOTileTextTheme(
            textColors.PrimaryText,
            textColors.MutedText,
            textColors.DisabledText
        )

        ' The icon's first color is SecondaryText tinted with BrandSecondary at 0.14, and its
        ' second is the same DisabledText as the tile text.
        Dim iconTheme As New DRAVOLIOTileIconTheme(
            Values.ColorMath.Mix(textColors.SecondaryText, brand.BrandSecondary, 0.14F),
            textColors.DisabledText
        )

        Return New TileThemeRecipe(
            surfaceTheme,
            textTheme,
            iconTheme
        )
    End Function
End Class
End Namespace
