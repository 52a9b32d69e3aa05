Namespace FloatRuntime

    '#<explain-tag>
    ''' <summary>
    ''' Represents the immediate business result of a Show request.
    ''' </summary>
    Friend Enum DRAVOLIOFloatShowStatus
        '#</explain-tag>

        Rejected
        ''' <summary>
        ''' Rejected, above, is zero, so an unset status reads as rejected.
        ''' </summary>
        Opened
        Queued
        Reused
    End Enum

End Namespace
