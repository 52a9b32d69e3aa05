Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Defines the canonical state machine of a floating element in the Float Runtime.
    ''' </summary>
    Friend Enum DRAVOLIOFloatState
        '#</explain-tag>

        Requested
        ''' <summary>
        ''' Kept member for member with DRAVOLIOFloatLifecycleState. Requested, above, is zero.
        ''' </summary>
        Opening
        Open
        Closing
        Closed
        Disposed
    End Enum

End Namespace
