' Derives a TopBarThemeRecipe from a theme foundation, producing eleven colors for the bar
' background, border, button states, separator and icon. Create checks the foundation and four of
' its parts, then computes the bar tones first because the border reuses them. Every result is
' passed to the recipe by position.
Imports SkiaSharp
Imports Privarex.UI.Values
Imports Privarex.UI.TopBar.Theming

Namespace Theming
    Friend NotInheritable Class DRAVOLIOSignatureTopBarThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(foundation As IMASThemeFoundation) As TopBarThemeRecipe

            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim textColors = foundation.TextColors
            Dim surface = foundation.Surface

            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' BarBackgroundBot is built from BarBackgroundMid rather than from the foundation, so
            ' the two tones stay linked. Both calls pass 255 as their last argument.
            Dim BarBackgroundMid = ThemeColorStyling.CreateArchitecturalBarTone(
                ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.22F),
                brand.BrandPrimary, 0.1F, 0.18F, 255)
            Dim BarBackgroundBot = ThemeColorStyling.CreateArchitecturalBarTone(
                BarBackgroundMid, brand.BrandPrimarySoft, 0.16F, 0.04F, 255)

            ' Darkens the mid bar tone and tints it with the secondary brand color, so any change
            ' to BarBackgroundMid moves the border too.
            Dim Border = ColorMath.Mix(
                ColorMath.TowardBlack(BarBackgroundMid, 0.16F),
                brand.BrandSecondary, 0.12F)

            ' SkiaSharp's WithAlpha forces the hover fill to alpha 255, whatever alpha the blend
            ' returns.
            Dim ButtonHover = ColorMath.Mix(
                SKColors.White,
                brand.BrandPrimarySoft, 0.22F).WithAlpha(255)

            Dim ButtonBorderHover = ColorMath.Mix(
                surface.BorderOuter,
                ColorMath.TowardBlack(brand.BrandSilver, 0.18F),
                0.34F)

            Dim ButtonGradientTopHover = ColorMath.Mix(
                SKColors.White,
                brand.BrandPrimarySoft, 0.08F)

            Dim ButtonGradientBotHover = ColorMath.Mix(
                surface.BorderInner,
                ColorMath.TowardBlack(brand.BrandSecondary, 0.28F),
                0.26F)

            ' Neutrals is read only here, for BorderStrong, yet it is still required to be
            ' non-null above.
            Dim ButtonBorderActive = ColorMath.Mix(
                neutrals.BorderStrong, brand.BrandSecondary, 0.22F)
            Dim ButtonDropShadowColor = ColorMath.Mix(
                surface.ShadowBase,
                ColorMath.TowardBlack(brand.BrandSecondary, 0.16F),
                0.18F)
            Dim HorizontalBarSeparator = ColorMath.Mix(
                surface.BorderInner, SKColors.Black, 0.3F)

            Dim ButtonIcon = ColorMath.Mix(textColors.PrimaryText, ColorMath.TowardBlack(brand.BrandPrimaryStrong, 0.24F), 0.1F)

            ' Argument order must match the TopBarThemeRecipe constructor. Swapping two values of
            ' the same type would compile without error.
            Return New TopBarThemeRecipe(
                BarBackgroundMid, BarBackgroundBot, Border,
                ButtonHover, ButtonBorderHover,
                ButtonGradientTopHover, ButtonGradientBotHover,
                ButtonBorderActive, ButtonDropShadowColor,
                HorizontalBarSeparator, ButtonIcon)

        End Function

    End Class
End Namespace
