' Produces the GreenOcean foundation in the same way: palette colours, then a background built
' with the GreenOcean intensity preset, then the FoundationTheme that combines them.
Namespace Theming

    Friend NotInheritable Class GreenOceanFoundationFactory
        Implements IThemeFoundationFactory

        Public Function BuildFoundation() As IMASThemeFoundation Implements IThemeFoundationFactory.BuildFoundation
            ' The same colors instance feeds both the background recipe and each colour group
            ' passed below.
            Dim colors As ThemeColors = GreenOceanThemeColors.Create()
            ' Pairing this preset with a different palette would give a background whose effect
            ' intensities do not match its colours.
            Dim background As New BackgroundTheme(
                DRAVOLIOSignatureBackgroundThemeRecipeFactory.Create(
                    colors,
                    Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.GreenOceanDRAVOLIOSignature
                )
            )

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
