Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Controls the intensity and behavior of the optional shield surface of a floating element.
    ''' </summary>
    Friend Enum DRAVOLIOFloatShieldMode
        '#</explain-tag>

        None
        ''' <summary>
        ''' None, above, is zero, so an unset mode means no shield.
        ''' </summary>
        Soft
        DecisionRequired
        SystemLocked
    End Enum

End Namespace
