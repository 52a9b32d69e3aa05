Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatPolicyAction
        ''' <summary>
        ''' The members differ in name and value from DRAVOLIOFloatShowPolicy, so do not cast between the
        ''' two.
        ''' </summary>
        Allow
        Reject
        Queue
        Replace
        CloseSameOwnerThenShow
        Reuse
    End Enum

End Namespace
