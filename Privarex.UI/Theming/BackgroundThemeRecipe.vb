Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Backdrop settings of one theme, filled in by the signature background factory.
    ''' </summary>
    Friend NotInheritable Class BackgroundThemeRecipe

        ''' <summary>
        ''' Every property here is freely settable and unchecked. An unset palette stays Nothing,
        ''' and BackgroundTheme's constructor is the point where that is rejected.
        ''' </summary>
        Friend Property [Default] As IMASBackgroundPaletteTheme
        Friend Property Secondary As IMASBackgroundPaletteTheme
        ''' <summary>
        ''' Unset numeric properties default to 0 and NoiseEnabled to False. A recipe that forgets a
        ''' value therefore yields a theme with that setting zeroed, not an error.
        ''' </summary>
        Friend Property TopLift As Single
        Friend Property BottomCool As Single
        Friend Property VignetteAlpha As Byte
        Friend Property NoiseEnabled As Boolean
        Friend Property NoiseAlpha As Byte
        Friend Property NoiseFrequency As Single
        Friend Property NoiseOctaves As Integer
        Friend Property OverlayTintStrength As Single
        Friend Property OverlayTintMix As Single
        Friend Property OverlayGrainAlpha As Byte
        Friend Property OverlayGrainScale As Single
        Friend Property OverlayNoiseFrequency As Single
        Friend Property OverlayNoiseOctaves As Integer
        Friend Property VignetteRadiusFactor As Single
        Friend Property TopGlowHeightBias As Single
        Friend Property VignetteCenterLiftMul As Single
        Friend Property VignetteInnerStopBase As Single
        Friend Property VignetteInnerStopLiftMul As Single
        Friend Property VignetteInnerStopMax As Single

    End Class
End Namespace
