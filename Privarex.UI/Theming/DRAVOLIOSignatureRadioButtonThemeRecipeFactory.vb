' Builds the radio button theme recipe, sharing label colors with the check box factory and taking
' selection colors from the foundation's selected interaction state. Create reads the selected
' fill and ring colors, falls back to brand colors when either is fully transparent, then derives
' the outer ring from the resulting ring color.
Namespace Theming
Friend NotInheritable Class DRAVOLIOSignatureRadioButtonThemeRecipeFactory
    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As RadioButtonThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        ' Label colors come from the check box factory, so radio and check box text use one
        ' source. Only NormalText and DisabledText are read from it here.
        Dim sharedLabelTheme As SelectionLabelTheme = DRAVOLIOSignatureCheckBoxThemeRecipeFactory.BuildSharedLabelTheme(foundation)
        Dim selectedFillColor As SkiaSharp.SKColor = foundation.Interaction.Selected.Fill.Color

        ' An alpha of 0 is treated as unset: Fill falls back to BrandPrimary, and below, Ring
        ' falls back to BrandPrimaryStrong. Any nonzero alpha, even 1, keeps the interaction
        ' color.
        If selectedFillColor.Alpha = 0 Then
            selectedFillColor = foundation.Brand.BrandPrimary
        End If

        Dim selectedRingColor As SkiaSharp.SKColor = foundation.Interaction.Selected.Ring.Color

        If selectedRingColor.Alpha = 0 Then
            selectedRingColor = foundation.Brand.BrandPrimaryStrong
        End If

        ' The outer ring starts from the ring color after any fallback. It is blended with white
        ' at weight 0.34 and then passed through ConstrainPerceptual with the bounds 0.56, 0.9,
        ' 0.02 and 0.075.
        Dim outerRadioRingColor As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(selectedRingColor, SkiaSharp.SKColors.White, 0.34F), 0.56F, 0.9F, 0.02F, 0.075F)

        Dim textTheme As New DRAVOLIORadioButtonTextTheme(
            sharedLabelTheme.NormalText,
            sharedLabelTheme.DisabledText
        )

        Dim selectionTheme As New DRAVOLIORadioButtonSelectionTheme(
            selectedFillColor,
            selectedRingColor,
            outerRadioRingColor
        )

        Return New RadioButtonThemeRecipe(
            textTheme,
            selectionTheme
        )
    End Function
End Class
End Namespace
