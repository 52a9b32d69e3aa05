' Produces the DarkBlueNightSky foundation by taking that palette's colours, deriving a background
' from them with the matching effect-intensity preset, and passing the background and each colour
' group to FoundationTheme.
Namespace Theming

    Friend NotInheritable Class DarkBlueNightSkyFoundationFactory
        Implements IThemeFoundationFactory

        Public Function BuildFoundation() As IMASThemeFoundation Implements IThemeFoundationFactory.BuildFoundation
            ' Every colour group below comes from this one palette, so the background and the
            ' foundation always share the same colours.
            Dim colors As ThemeColors = DarkBlueNightSkyThemeColors.Create()
            ' The preset tells the background recipe which intensity profile applies, and it must
            ' name the same theme as the palette above.
            Dim background As New BackgroundTheme(
                DRAVOLIOSignatureBackgroundThemeRecipeFactory.Create(
                    colors,
                    Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.DarkBlueNightSkyDRAVOLIOSignature
                )
            )

            ' Argument order must match the FoundationTheme constructor.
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
