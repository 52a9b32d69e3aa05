' Builds the toast theme recipe from text colors plus one fill per tone. Create requires the
' brand, neutral, semantic, text and surface sub-themes. It derives the neutral and information
' fills from perceptual LCH blends, takes the success, warning and error fills from the semantic
' colors, and passes every fill through ConstrainPerceptual. The fills are then packed into the
' tones theme.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureToastThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As ToastThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IMASBrandTheme = foundation.Brand
        Dim neutrals As IMASNeutralTheme = foundation.Neutrals
        Dim semantics As IMASSemanticTheme = foundation.Semantics
        Dim textColors As IMASTextColorTheme = foundation.TextColors
        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If semantics Is Nothing Then
            Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
        End If

        If textColors Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' The text colors are taken unchanged and are not tinted per tone.
        Dim textTheme As New DRAVOLIOToastTextTheme(
            textColors.PrimaryText,
            textColors.SecondaryText
        )

        ' The neutral and information fills use MixPerceptualLch rather than Mix. The success,
        ' warning and error fills skip blending and only constrain the semantic color. Each fill
        ' has its own four bounds, such as 0.72, 0.84, 0.01, 0.03 for neutral.
        Dim neutralFill As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.MixPerceptualLch(brand.BrandSilver, surface.BackgroundColdTint, 0.42F), 0.72F, 0.84F, 0.01F, 0.03F)
        Dim informationFill As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.MixPerceptualLch(brand.BrandHighlight, brand.BrandPrimary, 0.24F), 0.52F, 0.66F, 0.03F, 0.08F)
        Dim successFill As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(semantics.Success, 0.5F, 0.68F, 0.03F, 0.09F)
        Dim warningFill As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(semantics.Warning, 0.6F, 0.78F, 0.035F, 0.1F)
        Dim errorFill As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(semantics.Danger, 0.56F, 0.74F, 0.03F, 0.09F)

        ' Each ToastTonePaletteTheme receives the same color for both arguments, so a tone's two
        ' colors are identical. Giving one tone two different colors means editing only its own
        ' line. The tone order is neutral, information, success, warning, error.
        Dim tonesTheme As New DRAVOLIOToastTonesTheme(
            New ToastTonePaletteTheme(neutralFill, neutralFill),
            New ToastTonePaletteTheme(informationFill, informationFill),
            New ToastTonePaletteTheme(successFill, successFill),
            New ToastTonePaletteTheme(warningFill, warningFill),
            New ToastTonePaletteTheme(errorFill, errorFill)
        )

        Return New ToastThemeRecipe(
            textTheme,
            tonesTheme
        )
    End Function
End Class
End Namespace
