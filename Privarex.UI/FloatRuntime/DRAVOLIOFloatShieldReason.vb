Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Provides the semantic reason for the existence of a shield.
    ''' </summary>
    Friend Enum DRAVOLIOFloatShieldReason
        '#</explain-tag>

        None
        ''' <summary>
        ''' None, above, is zero, so an unset reason pairs with no shield.
        ''' </summary>
        RequiresUserDecision
        CriticalConfirmation
        InProgressOperation
        PreventDataLoss
        OwnedModalFlow
    End Enum

End Namespace
