Namespace Motion

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOMotionPlaybackState"/> values.
    ''' </summary>
    Friend Enum DRAVOLIOMotionPlaybackState

        ''' <summary>Represents the Idle member.</summary>
        Idle

        ''' <summary>Represents the Running member.</summary>
        Running

        ''' <summary>Represents the Completed member.</summary>
        Completed

        ''' <summary>Represents the Cancelled member.</summary>
        Cancelled

    End Enum

End Namespace
