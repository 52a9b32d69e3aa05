' Steps one transition plan through elapsed time, turning each step into a frame that carries raw
' progress, eased progress and the interpolated value. Completed and Cancelled are terminal: once
' either is reached, Advance only reports the current frame again.
Namespace Motion
    Friend NotInheritable Class DRAVOLIOMotionTimeline
        Private ReadOnly _plan As DRAVOLIOMotionTransitionPlan
        Private _elapsedMs As Integer
        Private _state As DRAVOLIOMotionPlaybackState

        Friend Sub New(plan As DRAVOLIOMotionTransitionPlan)
            If plan Is Nothing Then
                Throw New ArgumentNullException(NameOf(plan))
            End If

            _plan = plan
            _elapsedMs = 0
            ' A plan that should not animate starts out Completed, so the first Advance just
            ' returns its end frame.
            _state = If(plan.ShouldAnimate, DRAVOLIOMotionPlaybackState.Running, DRAVOLIOMotionPlaybackState.Completed)
        End Sub

        Friend ReadOnly Property Plan As DRAVOLIOMotionTransitionPlan
            Get
                Return _plan
            End Get
        End Property

        Friend ReadOnly Property State As DRAVOLIOMotionPlaybackState
            Get
                Return _state
            End Get
        End Property

        Friend Function CurrentFrame() As DRAVOLIOMotionFrame
            Return CreateFrame(_elapsedMs, _state)
        End Function

        Friend Function Advance(deltaMs As Integer) As DRAVOLIOMotionFrame
            ' Terminal states freeze elapsed time, and any further delta is ignored.
            If _state = DRAVOLIOMotionPlaybackState.Cancelled OrElse _state = DRAVOLIOMotionPlaybackState.Completed Then
                Return CurrentFrame()
            End If

            _elapsedMs += DRAVOLIOMotionClock.NormalizeDeltaMs(deltaMs)
            ' Elapsed time is capped at the effective duration, so a late frame lands exactly on
            ' the end instead of past it.
            If _elapsedMs >= _plan.EffectiveDurationMs Then
                _elapsedMs = _plan.EffectiveDurationMs
                _state = DRAVOLIOMotionPlaybackState.Completed
            Else
                _state = DRAVOLIOMotionPlaybackState.Running
            End If

            Return CreateFrame(_elapsedMs, _state)
        End Function

        Friend Function Complete() As DRAVOLIOMotionFrame
            _elapsedMs = _plan.EffectiveDurationMs
            _state = DRAVOLIOMotionPlaybackState.Completed
            Return CurrentFrame()
        End Function

        Friend Function Cancel() As DRAVOLIOMotionFrame
            ' Unlike Complete, this leaves elapsed time where it stopped, so the returned frame
            ' holds the value reached mid-transition.
            _state = DRAVOLIOMotionPlaybackState.Cancelled
            Return CurrentFrame()
        End Function

        Private Function CreateFrame(elapsedMs As Integer, state As DRAVOLIOMotionPlaybackState) As DRAVOLIOMotionFrame
            Dim durationMs = Math.Max(0, _plan.EffectiveDurationMs)
            Dim progress As Single
            ' A zero or negative duration makes the transition instant, with progress 1 whatever
            ' the elapsed time.
            If durationMs <= 0 Then
                progress = 1.0F
            Else
                progress = DRAVOLIOMotionEasingEvaluator.Clamp01(CSng(elapsedMs) / CSng(durationMs))
            End If

            Dim easedProgress = DRAVOLIOMotionEasingEvaluator.Evaluate(_plan.Token.Easing, progress)
            ' Linear interpolation on the eased progress: from 10 to 30 with an eased progress of
            ' 0.5 gives 20.
            Dim currentValue = _plan.FromValue + (_plan.ToValue - _plan.FromValue) * easedProgress
            Return New DRAVOLIOMotionFrame(elapsedMs, durationMs, progress, easedProgress, currentValue, state)
        End Function
    End Class
End Namespace
