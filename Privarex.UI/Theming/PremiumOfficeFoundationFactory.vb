' Produces the PremiumOffice foundation by combining that palette's colour groups with a
' background derived from them under the PremiumOffice intensity preset.
Namespace Theming

    ''' <summary>
    ''' This class has no fields, so each BuildFoundation call starts from a fresh palette.
    ''' </summary>
    Friend NotInheritable Class PremiumOfficeFoundationFactory
        Implements IThemeFoundationFactory

        Public Function BuildFoundation() As IMASThemeFoundation Implements IThemeFoundationFactory.BuildFoundation
            ' The palette is created anew on every call, and both the background recipe and the
            ' foundation read from this single instance.
            Dim colors As ThemeColors = PremiumOfficeThemeColors.Create()
            ' The background is built before the foundation because it is the first argument to
            ' FoundationTheme.
            Dim background As New BackgroundTheme(
                DRAVOLIOSignatureBackgroundThemeRecipeFactory.Create(
                    colors,
                    Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.PremiumOfficeDRAVOLIOSignature
                )
            )

            ' Keep this order in line with the FoundationTheme constructor. Swapping two
            ' same-typed neighbours, such as the Dravolio surfaces, compiles but yields wrong colours.
            Return New FoundationTheme(
                background,
                colors.Brand,
                colors.Neutrals,
                colors.Semantics,
                colors.TextColors,
                colors.Interaction,
                colors.TalNeutralInteraction,
                colors.TalPrimaryInteraction,
                colors.Surface,
                colors.TalNeutralSurface,
                colors.TalPrimarySurface,
                colors.DravolioNeutralSurface,
                colors.DravolioPrimarySurface,
                colors.DravolioSubtleSurface
            )
        End Function

    End Class

End Namespace
