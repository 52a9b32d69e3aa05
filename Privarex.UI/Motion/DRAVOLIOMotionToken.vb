' Holds an immutable animation token: id, purpose, duration, easing and an essential flag. Changes
' are made through WithDuration and WithEasing, which return new tokens and leave the original
' untouched.
Namespace Motion

''' <summary>
''' Semantic animation token used by particular runtime systems.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionToken

    Private _Id As DRAVOLIOMotionTokenId
    Private _Purpose As DRAVOLIOMotionPurpose
    Private _DurationMs As Integer
    Private _Easing As DRAVOLIOMotionEasing
    Private _IsEssential As Boolean

    Friend Sub New(
            id As DRAVOLIOMotionTokenId,
            purpose As DRAVOLIOMotionPurpose,
            durationMs As Integer,
            easing As DRAVOLIOMotionEasing,
            isEssential As Boolean)
        _Id = id
        _Purpose = purpose
        ' Negative durations are stored as 0, so DurationMs is never negative.
        _DurationMs = Math.Max(0, durationMs)
        _Easing = easing
        _IsEssential = isEssential
    End Sub

    Friend ReadOnly Property Id As DRAVOLIOMotionTokenId
        Get
            Return _Id
        End Get
    End Property

    Friend ReadOnly Property Purpose As DRAVOLIOMotionPurpose
        Get
            Return _Purpose
        End Get
    End Property

    Friend ReadOnly Property DurationMs As Integer
        Get
            Return _DurationMs
        End Get
    End Property

    Friend ReadOnly Property Easing As DRAVOLIOMotionEasing
        Get
            Return _Easing
        End Get
    End Property

    Friend ReadOnly Property IsEssential As Boolean
        Get
            Return _IsEssential
        End Get
    End Property

    ''' <summary>
    ''' Both With methods pass through the constructor, so its clamping applies again. For example,
    ''' WithDuration(-50) yields a token with DurationMs 0.
    ''' </summary>
    Friend Function WithDuration(durationMs As Integer) As DRAVOLIOMotionToken
        Return New DRAVOLIOMotionToken(Id, Purpose, durationMs, Easing, IsEssential)
    End Function

    Friend Function WithEasing(easing As DRAVOLIOMotionEasing) As DRAVOLIOMotionToken
        Return New DRAVOLIOMotionToken(Id, Purpose, DurationMs, easing, IsEssential)
    End Function

End Class

End Namespace
