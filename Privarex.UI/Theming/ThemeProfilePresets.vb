' Supplies one ThemeDerivationProfile per named theme. Each function builds a fresh instance with
' an object initialiser, so callers can change the result without affecting later calls.
' Properties a preset leaves out keep the profile's defaults.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeProfilePresets

        ''' <summary>
        ''' The private constructor means the presets are reached only through the shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Sets SurfaceMetallicInfluence to 0.1, the same as the default. BackgroundSecondaryDepth
        ''' is left at 1.0. This is the only preset whose interaction intensity and alpha boost are
        ''' both above 1, at 1.08.
        ''' </summary>
        Friend Shared Function PremiumOffice() As ThemeDerivationProfile
            Return New ThemeDerivationProfile With {
                .CoolHueDegrees = 226,
                .NeutralChromaMax = 0.026F,
                .SurfaceChromaMax = 0.024F,
                .InteractionIntensity = 1.08F,
                .InteractionAlphaBoost = 1.08F,
                .SurfaceBrandInfluence = 0.08F,
                .SurfaceMetallicInfluence = 0.1F,
                .BackgroundBrandInfluence = 0.1F,
                .DravolioButtonContrast = 1.08F,
                .DravolioButtonGloss = 1.12F,
                .TalUsesWarmClassicSurface = False,
                .TalUsesBluePrimarySurface = True
            }
        End Function

        ''' <summary>
        ''' This is the only preset that changes BackgroundSecondaryDepth, to 1.08. It sets both Tal
        ''' surface flags to True, and its interaction values of 0.96 are the only ones below 1.
        ''' </summary>
        Friend Shared Function DarkBlueNightSky() As ThemeDerivationProfile
            Return New ThemeDerivationProfile With {
                .CoolHueDegrees = 228,
                .NeutralChromaMax = 0.034F,
                .SurfaceChromaMax = 0.032F,
                .InteractionIntensity = 0.96F,
                .InteractionAlphaBoost = 0.96F,
                .SurfaceBrandInfluence = 0.14F,
                .SurfaceMetallicInfluence = 0.12F,
                .BackgroundBrandInfluence = 0.18F,
                .BackgroundSecondaryDepth = 1.08F,
                .DravolioButtonContrast = 1.0F,
                .DravolioButtonGloss = 1.0F,
                .TalUsesWarmClassicSurface = True,
                .TalUsesBluePrimarySurface = True
            }
        End Function

        ''' <summary>
        ''' This is the only preset with TalUsesBluePrimarySurface False, and its
        ''' InteractionAlphaBoost of 1.0 equals the default.
        ''' </summary>
        Friend Shared Function GreenOcean() As ThemeDerivationProfile
            Return New ThemeDerivationProfile With {
                .CoolHueDegrees = 224,
                .NeutralChromaMax = 0.032F,
                .SurfaceChromaMax = 0.03F,
                .InteractionIntensity = 1.02F,
                .InteractionAlphaBoost = 1.0F,
                .SurfaceBrandInfluence = 0.12F,
                .SurfaceMetallicInfluence = 0.12F,
                .BackgroundBrandInfluence = 0.16F,
                .DravolioButtonContrast = 1.02F,
                .DravolioButtonGloss = 1.04F,
                .TalUsesWarmClassicSurface = True,
                .TalUsesBluePrimarySurface = False
            }
        End Function

    End Class
End Namespace
