Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Controls the behavior of the Show request when the target slot is occupied.
    ''' </summary>
    Friend Enum DRAVOLIOFloatShowPolicy
        '#</explain-tag>

        FailIfOccupied
        ''' <summary>
        ''' FailIfOccupied, above, is zero, so an unset policy is FailIfOccupied.
        ''' </summary>
        ReplaceCurrent
        QueueAfterCurrentClosed
        CloseSameOwnerThenShow
        ReuseIfSameOwner
    End Enum

End Namespace
