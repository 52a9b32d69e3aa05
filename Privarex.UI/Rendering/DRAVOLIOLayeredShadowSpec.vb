Namespace Rendering

    ''' <summary>
    ''' The fields and types are identical to DRAVOLIOCardShadowSpec, so the two can be copied field by
    ''' field.
    ''' </summary>
    Friend Structure DRAVOLIOLayeredShadowSpec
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
