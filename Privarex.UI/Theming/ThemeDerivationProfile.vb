' Holds the tuning values that separate one theme's colour derivation from another's. The
' properties are settable with defaults, so a preset sets only what differs and the rest keep
' these values.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeDerivationProfile

        ''' <summary>
        ''' The literal 228 is an integer that converts to Single. Presets override this value,
        ''' while the three silver properties below keep their defaults in every preset shown.
        ''' </summary>
        Friend Property CoolHueDegrees As Single = 228
        Friend Property BrandTowardSilver As Single = 0.06F
        Friend Property BrandSoftTowardSilver As Single = 0.12F
        Friend Property HighlightTowardSilver As Single = 0.22F

        Friend Property NeutralChromaMax As Single = 0.03F
        Friend Property SurfaceChromaMax As Single = 0.026F
        Friend Property InteractionIntensity As Single = 1.0F
        Friend Property InteractionAlphaBoost As Single = 1.0F

        Friend Property SurfaceBrandInfluence As Single = 0.1F
        Friend Property SurfaceMetallicInfluence As Single = 0.1F
        Friend Property BackgroundBrandInfluence As Single = 0.14F
        ''' <summary>
        ''' Only the DarkBlueNightSky preset changes this; the other two keep 1.0.
        ''' </summary>
        Friend Property BackgroundSecondaryDepth As Single = 1.0F

        Friend Property DravolioButtonContrast As Single = 1.0F
        Friend Property DravolioButtonGloss As Single = 1.0F

        ''' <summary>
        ''' Each preset sets both flags explicitly, so these False defaults apply only to profiles
        ''' created outside the presets.
        ''' </summary>
        Friend Property TalUsesWarmClassicSurface As Boolean = False
        Friend Property TalUsesBluePrimarySurface As Boolean = False

    End Class
End Namespace
