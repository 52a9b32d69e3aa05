' Pairs a required token with a start value, an end value and an effective duration that the
' constructor takes separately. The constructor never reads the token's own DurationMs.
Namespace Motion

''' <summary>
''' Resolved transition plan from a motion token plus semantic value range.
''' </summary>
Friend NotInheritable Class DRAVOLIOMotionTransitionPlan

    Private _Token As DRAVOLIOMotionToken
    Private _FromValue As Single
    Private _ToValue As Single
    Private _EffectiveDurationMs As Integer

    Friend Sub New(
            token As DRAVOLIOMotionToken,
            fromValue As Single,
            toValue As Single,
            effectiveDurationMs As Integer)
        If token Is Nothing Then Throw New ArgumentNullException(NameOf(token))

        _Token = token
        _FromValue = fromValue
        _ToValue = toValue
        ' A negative effective duration is stored as 0, which makes ShouldAnimate False.
        _EffectiveDurationMs = Math.Max(0, effectiveDurationMs)
    End Sub

    Friend ReadOnly Property Token As DRAVOLIOMotionToken
        Get
            Return _Token
        End Get
    End Property

    Friend ReadOnly Property FromValue As Single
        Get
            Return _FromValue
        End Get
    End Property

    Friend ReadOnly Property ToValue As Single
        Get
            Return _ToValue
        End Get
    End Property

    Friend ReadOnly Property EffectiveDurationMs As Integer
        Get
            Return _EffectiveDurationMs
        End Get
    End Property

    Friend ReadOnly Property ShouldAnimate As Boolean
        Get
            ' Animation needs a positive duration and a change larger than 0.0001. For example,
            ' going from 0 to 0.00005 over 200 ms gives False.
            Return EffectiveDurationMs > 0 AndAlso Math.Abs(ToValue - FromValue) > 0.0001F
        End Get
    End Property

End Class

End Namespace
