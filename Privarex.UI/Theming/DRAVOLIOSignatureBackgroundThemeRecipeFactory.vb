Option Strict On
Option Explicit On

Imports Privarex.UI.Values

Namespace Theming
    ''' <summary>
    ''' Builds the backdrop recipe of a signature theme from its colour set. The lift, vignette
    ''' and noise settings are the shared background tokens; the preset picks the derivation
    ''' profile whose brand influence and depth set the overlay tint and grain.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSignatureBackgroundThemeRecipeFactory

        Private Sub New()
        End Sub

        Friend Shared Function Create(colors As ThemeColors, preset As DRAVOLIOVisualEffectIntensityProfiles.ThemePreset) As BackgroundThemeRecipe
            If colors Is Nothing Then Throw New ArgumentNullException(NameOf(colors))

            Dim profile = ResolveProfile(preset)

            Return New BackgroundThemeRecipe With {
                .Default = colors.BackgroundDefault,
                .Secondary = colors.BackgroundSecondary,
                .TopLift = BackgroundTokens.TopLift,
                .BottomCool = BackgroundTokens.BottomCool,
                .VignetteAlpha = BackgroundTokens.VignetteAlpha,
                .NoiseEnabled = BackgroundTokens.NoiseEnabled,
                .NoiseAlpha = BackgroundTokens.NoiseAlpha,
                .NoiseFrequency = BackgroundTokens.NoiseFrequency,
                .NoiseOctaves = BackgroundTokens.NoiseOctaves,
                .OverlayTintStrength = profile.BackgroundBrandInfluence,
                .OverlayTintMix = profile.SurfaceBrandInfluence,
                .OverlayGrainAlpha = BackgroundTokens.NoiseAlpha,
                .OverlayGrainScale = profile.BackgroundSecondaryDepth,
                .OverlayNoiseFrequency = BackgroundTokens.NoiseFrequency,
                .OverlayNoiseOctaves = BackgroundTokens.NoiseOctaves,
                .VignetteRadiusFactor = BackgroundTokens.VignetteRadiusFactor,
                .TopGlowHeightBias = BackgroundTokens.TopGlowHeightBias,
                .VignetteCenterLiftMul = BackgroundTokens.VignetteCenterLiftMul,
                .VignetteInnerStopBase = BackgroundTokens.VignetteInnerStopBase,
                .VignetteInnerStopLiftMul = BackgroundTokens.VignetteInnerStopLiftMul,
                .VignetteInnerStopMax = BackgroundTokens.VignetteInnerStopMax
            }
        End Function

        ''' <summary>
        ''' Unknown presets fall back to the office profile, like the office menu bar palette.
        ''' </summary>
        Private Shared Function ResolveProfile(preset As DRAVOLIOVisualEffectIntensityProfiles.ThemePreset) As ThemeDerivationProfile
            Select Case preset
                Case DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.GreenOceanDRAVOLIOSignature
                    Return ThemeProfilePresets.GreenOcean()
                Case DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.DarkBlueNightSkyDRAVOLIOSignature
                    Return ThemeProfilePresets.DarkBlueNightSky()
                Case Else
                    Return ThemeProfilePresets.PremiumOffice()
            End Select
        End Function

    End Class
End Namespace
