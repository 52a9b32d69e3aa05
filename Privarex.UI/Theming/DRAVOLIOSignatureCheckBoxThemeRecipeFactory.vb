' Builds the check box theme recipe from a theme foundation. Label colors come from the shared
' text palette through BuildSharedLabelTheme. Selection colors come from the foundation's
' selected-interaction fill and ring, and fall back to brand colors when those are fully
' transparent. A lifted color is then derived from the resolved ring.
Option Strict On
Option Explicit On

Imports Privarex.UI.Values

Namespace Theming

Friend NotInheritable Class DRAVOLIOSignatureCheckBoxThemeRecipeFactory

    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As CheckBoxThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim labels = BuildSharedLabelTheme(foundation)
        Dim selectedFill = foundation.Interaction.Selected.Fill.Color
        ' An alpha of 0 counts as unset. For example, a fully transparent selected fill is
        ' replaced by BrandPrimary, so the selection fill is transparent only if BrandPrimary is.
        If selectedFill.Alpha = 0 Then selectedFill = foundation.Brand.BrandPrimary
        Dim selectedRing = foundation.Interaction.Selected.Ring.Color
        If selectedRing.Alpha = 0 Then selectedRing = foundation.Brand.BrandPrimaryStrong
        ' Uses the ring after its fallback has been applied. The ring is mixed with white at
        ' weight 0.45, then held to lightness 0.62–0.94 and chroma 0.02–0.08, the bound order that
        ' LimitSurface in the media factory names.
        Dim checkboxPrimaryLift = ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(selectedRing, SkiaSharp.SKColors.White, 0.45F), 0.62F, 0.94F, 0.02F, 0.08F)

        Return New CheckBoxThemeRecipe(
            New DRAVOLIOCheckBoxTextTheme(
                labels.NormalText,
                labels.DisabledText
            ),
            New DRAVOLIOCheckBoxSelectionTheme(
                selectedFill,
                selectedRing,
                checkboxPrimaryLift
            )
        )
    End Function

    ''' <summary>
    ''' Throws when TextColors is missing rather than passing Nothing into the label theme. Create
    ''' reads TextColors only through this method, so it relies on this check.
    ''' </summary>
    Friend Shared Function BuildSharedLabelTheme(foundation As IMASThemeFoundation) As SelectionLabelTheme
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))
        If foundation.TextColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")

        Return New SelectionLabelTheme(
            foundation.TextColors.PrimaryText,
            foundation.TextColors.DisabledText
        )
    End Function

End Class

End Namespace
