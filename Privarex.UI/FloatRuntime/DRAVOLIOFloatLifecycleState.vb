Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatLifecycleState
        ''' <summary>
        ''' Same members in the same order as DRAVOLIOFloatState, values 0 to 5.
        ''' </summary>
        Requested
        Opening
        Open
        Closing
        Closed
        Disposed
        Created
    End Enum

End Namespace
