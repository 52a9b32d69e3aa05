' Background rendering settings: two color palettes plus scalar tuning for top lift, vignette,
' noise and a grain overlay. Alpha settings are Byte, so they span 0 to 255; strengths, factors,
' biases and frequencies are Single; octave counts are Integer.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASBackgroundTheme

        ''' <summary>
        ''' Default and Secondary each supply a full palette, while every scalar below exists once,
        ''' so both palettes share the same lift, vignette, noise and overlay tuning.
        ''' </summary>
        ReadOnly Property [Default] As IMASBackgroundPaletteTheme
        ReadOnly Property Secondary As IMASBackgroundPaletteTheme
        ReadOnly Property TopLift As Single
        ReadOnly Property BottomCool As Single
        ReadOnly Property VignetteAlpha As Byte
        ReadOnly Property NoiseEnabled As Boolean
        ''' <summary>
        ''' Noise alpha, frequency and octaves exist separately from the overlay's own alpha,
        ''' frequency and octaves, so the two noise layers are tuned independently.
        ''' </summary>
        ReadOnly Property NoiseAlpha As Byte
        ReadOnly Property NoiseFrequency As Single
        ReadOnly Property NoiseOctaves As Integer
        ReadOnly Property OverlayTintStrength As Single
        ReadOnly Property OverlayTintMix As Single
        ReadOnly Property OverlayGrainAlpha As Byte
        ReadOnly Property OverlayGrainScale As Single
        ReadOnly Property OverlayNoiseFrequency As Single
        ReadOnly Property OverlayNoiseOctaves As Integer
        ReadOnly Property VignetteRadiusFactor As Single
        ReadOnly Property TopGlowHeightBias As Single
        ReadOnly Property VignetteCenterLiftMul As Single
        ReadOnly Property VignetteInnerStopBase As Single
        ReadOnly Property VignetteInnerStopLiftMul As Single
        ReadOnly Property VignetteInnerStopMax As Single

    End Interface
End Namespace
