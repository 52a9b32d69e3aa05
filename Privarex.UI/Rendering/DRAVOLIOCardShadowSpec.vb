' Holds two shadow layers, A and B, each with a sigma, an alpha and a vertical offset in DIPs,
' plus padding fields in pixels.
Namespace Rendering
    Friend Structure DRAVOLIOCardShadowSpec

        Friend SigmaA_Dip As Single
        Friend AlphaA As Byte
        Friend OffY_A_Dip As Single

        Friend SigmaB_Dip As Single
        Friend AlphaB As Byte
        Friend OffY_B_Dip As Single

        Friend PadMinPx As Integer
        Friend PadSigmaMul As Single

    End Structure


End Namespace
