' Holds constant values for the shared canvas backdrop: tone amounts for the top and bottom,
' vignette strength and radius, a noise layer, and small epsilons. No values are computed here,
' and the private constructor keeps the class from being instantiated.
Namespace Values

    ''' <summary>
    ''' Semantic tones for the shared DRAVOLIO canvas backdrop.
    ''' </summary>
    Friend NotInheritable Class BackgroundTokens

        Private Sub New()
            MyBase.New()
        End Sub

        Friend Const TopLift As Single = 0.14F
        Friend Const BottomCool As Single = 0.24F
        Friend Const VignetteAlpha As Byte = &H2AUI
        Friend Const VignetteRadiusFactor As Single = 1.25F
        Friend Const NoiseEnabled As Boolean = True
        Friend Const NoiseAlpha As Byte = 16
        Friend Const NoiseFrequency As Single = 0.85F
        ''' <summary>
        ''' NoiseFrequency 0.85 sits above NoiseFreqMin 0.2, the lowest frequency named in this
        ''' class.
        ''' </summary>
        Friend Const NoiseOctaves As Integer = 3

        Friend Const TopGlowHeightBias As Single = 0.67F
        Friend Const VignetteCenterLiftMul As Single = 0.71F
        Friend Const VignetteInnerStopBase As Single = 0.5F
        Friend Const VignetteInnerStopLiftMul As Single = 0.85F
        Friend Const VignetteInnerStopMax As Single = 0.95F
        Friend Const NoiseFreqMin As Single = 0.2F
        ''' <summary>
        ''' There are two separate tolerances, one for DPI values and one for other floats, with the
        ''' DPI tolerance ten times looser.
        ''' </summary>
        Friend Const CacheEpsDpi As Single = 0.001F
        Friend Const CacheEpsFloat As Single = 0.0001F

    End Class

End Namespace
