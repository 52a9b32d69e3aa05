' Holds one immutable frame of playback: elapsed time, duration, linear and eased progress, the
' resulting value and the playback state. All fields are set once in the constructor and exposed
' only through read-only properties.
Namespace Motion

''' <summary>
''' One deterministic frame produced from a transition plan.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionFrame

    Private _ElapsedMs As Integer
    Private _DurationMs As Integer
    Private _LinearProgress As Single
    Private _EasedProgress As Single
    Private _Value As Single
    Private _State As DRAVOLIOMotionPlaybackState

    ''' <summary>
    ''' The constructor stores its arguments as given and does no clamping or consistency checks.
    ''' Whoever builds the frame must supply progress and value that agree with elapsed time and
    ''' duration.
    ''' </summary>
    Friend Sub New(
            elapsedMs As Integer,
            durationMs As Integer,
            linearProgress As Single,
            easedProgress As Single,
            value As Single,
            state As DRAVOLIOMotionPlaybackState)
        _ElapsedMs = elapsedMs
        _DurationMs = durationMs
        _LinearProgress = linearProgress
        _EasedProgress = easedProgress
        _Value = value
        _State = state
    End Sub

    Friend ReadOnly Property ElapsedMs As Integer
        Get
            Return _ElapsedMs
        End Get
    End Property

    Friend ReadOnly Property DurationMs As Integer
        Get
            Return _DurationMs
        End Get
    End Property

    Friend ReadOnly Property LinearProgress As Single
        Get
            Return _LinearProgress
        End Get
    End Property

    Friend ReadOnly Property EasedProgress As Single
        Get
            Return _EasedProgress
        End Get
    End Property

    Friend ReadOnly Property Value As Single
        Get
            Return _Value
        End Get
    End Property

    Friend ReadOnly Property State As DRAVOLIOMotionPlaybackState
        Get
            Return _State
        End Get
    End Property

    ''' <summary>
    ''' A frame counts as complete when playback ended either normally or by cancellation. Every
    ''' other state, including any paused state, reports False.
    ''' </summary>
    Friend ReadOnly Property IsComplete As Boolean
        Get
            Return State = DRAVOLIOMotionPlaybackState.Completed OrElse
                   State = DRAVOLIOMotionPlaybackState.Cancelled
        End Get
    End Property

End Class

End Namespace
