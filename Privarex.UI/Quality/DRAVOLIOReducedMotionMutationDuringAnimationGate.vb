' Checks that changing the process reduced-motion mode during an animation affects only plans
' created afterwards. The first probe starts a long runner under full motion on its own clock,
' then switches to disabling non-essential motion. It checks that new plans stop animating while
' the running runner keeps ticking with its original duration until it is disposed. The second
' probe cycles through prefer-reduced, disabled and full motion and checks each new plan against
' its mode. Each probe sets the mode it needs, and Passes restores the caller's mode in Finally.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion

Namespace Quality
''' <summary>
''' Production evidence that mutating the process reduced-motion policy while an
''' animation is running is coherent. An active runner retains its creation plan,
''' while reduced-motion policy applies to newly created plans.
''' </summary>
Friend NotInheritable Class DRAVOLIOReducedMotionMutationDuringAnimationGate
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Unlike the other motion gates, Passes does not force full motion itself, because each probe
    ''' sets its own mode first. An exception is logged as diagnostic-only and yields False.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Dim originalMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionSystem.ReducedMotionMode
        Try
            Return ProbeActiveRunnerSurvivesPolicyMutation() AndAlso
                   ProbeNewPlansHonorMutationImmediately()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                      NameOf(DRAVOLIOReducedMotionMutationDuringAnimationGate),
                                                      NameOf(Passes),
                                                      "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOReducedMotionMutationDuringAnimationGate.vb",
                                                      26)
            Return False
        Finally
            DRAVOLIOMotionSystem.ReducedMotionMode = originalMode
        End Try
    End Function

    Private Shared Function ProbeActiveRunnerSurvivesPolicyMutation() As Boolean
        DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion

        Using clock As New DRAVOLIOMotionFrameClock("reduced-motion-active-runner")
            Dim owner As New Object()
            Dim progressCount As Integer = 0
            Dim frameRequestCount As Integer = 0
            Dim completionCount As Integer = 0
            Dim firstFrame As DRAVOLIOMotionFrame = Nothing
            Dim runner As DRAVOLIOMotionTimelineRunner = Nothing

            Try
                ' The 600000 ms linear duration supports the later check that one advance leaves
                ' the runner uncompleted. The plan must animate under full motion, or the probe
                ' would exercise nothing.
                Dim activePlan As DRAVOLIOMotionTransitionPlan =
                    DRAVOLIOMotionSystem.CreateTransitionPlan(
                        DRAVOLIOMotionTokenId.RowSelectionMove,
                        0.0F,
                        1.0F,
                        600000,
                        DRAVOLIOMotionEasing.Linear)
                If Not activePlan.ShouldAnimate Then Return False

                ' The parameterless callback counts frame requests, the first frame callback
                ' counts progress and keeps the latest frame, and the second frame callback counts
                ' completions. The clock is passed explicitly.
                runner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                    owner,
                    "reduced-motion-active-runner",
                    activePlan,
                    Sub() frameRequestCount += 1,
                    Sub(frame As DRAVOLIOMotionFrame)
                        progressCount += 1
                        ' The variable is reassigned on every progress frame, so at the duration
                        ' check it holds the frame from the advance made after the mode change,
                        ' not the frame from Start.
                        firstFrame = frame
                    End Sub,
                    Sub(frame As DRAVOLIOMotionFrame) completionCount += 1,
                    clock)

                runner.Start()
                ' Start is expected to give one progress frame and one frame request before any
                ' advance.
                If progressCount <> 1 Then Return False
                If frameRequestCount <> 1 Then Return False
                If clock.ActiveConsumerCount() <> 1 Then Return False

                ' The mode changes while the runner is still registered on the clock.
                DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion

                ' The already-created plan remains coherent for its owner while
                ' future plans immediately obey the new process policy.
                Dim reducedFuturePlan As DRAVOLIOMotionTransitionPlan =
                    DRAVOLIOMotionSystem.CreateTransitionPlan(
                        DRAVOLIOMotionTokenId.RowSelectionMove,
                        0.0F,
                        1.0F)
                ' The short overload uses the token's default duration. Under the disabled mode
                ' the new plan must neither animate nor keep any duration.
                If reducedFuturePlan.ShouldAnimate Then Return False
                If reducedFuturePlan.EffectiveDurationMs <> 0 Then Return False

                ' Under the new mode the running runner must keep ticking without completing,
                ' and its frames must keep the original plan's duration.
                If Not clock.AdvanceScheduledAnimations() Then Return False
                If progressCount <= 1 Then Return False
                If frameRequestCount <= 1 Then Return False
                If completionCount <> 0 Then Return False
                If firstFrame Is Nothing Then Return False
                ' The frame's duration must equal the effective duration the plan got under full
                ' motion, which shows the runner still uses its creation plan.
                If firstFrame.DurationMs <> activePlan.EffectiveDurationMs Then Return False
                If clock.ActiveConsumerCount() <> 1 Then Return False

                ' The runner is disposed and cleared here so that Finally does not dispose it
                ' again, and disposal must bring the clock's consumer count to 0. Finally still
                ' covers every early return.
                runner.Dispose()
                runner = Nothing
                Return clock.ActiveConsumerCount() = 0
            Finally
                If runner IsNot Nothing Then runner.Dispose()
            End Try
        End Using
    End Function

    Private Shared Function ProbeNewPlansHonorMutationImmediately() As Boolean
        ' Each plan in this probe is created right after a mode change, so it reflects that mode.
        DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.PreferReducedMotion

        Dim reducedPlan As DRAVOLIOMotionTransitionPlan =
            DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.RowSelectionMove,
                0.0F,
                1.0F)
        ' Prefer-reduced still animates, but its duration must not exceed 60 ms.
        If Not reducedPlan.ShouldAnimate Then Return False
        If reducedPlan.EffectiveDurationMs > 60 Then Return False

        DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion

        Dim disabledPlan As DRAVOLIOMotionTransitionPlan =
            DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.RowSelectionMove,
                0.0F,
                1.0F)
        If disabledPlan.ShouldAnimate Then Return False
        If disabledPlan.EffectiveDurationMs <> 0 Then Return False

        DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion

        Dim fullPlan As DRAVOLIOMotionTransitionPlan =
            DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.RowSelectionMove,
                0.0F,
                1.0F)
        ' Full motion must animate and last strictly longer than the reduced plan. For example, a
        ' reduced duration of 40 ms requires a full duration above 40 ms, and equal durations
        ' fail.
        Return fullPlan.ShouldAnimate AndAlso
               fullPlan.EffectiveDurationMs > reducedPlan.EffectiveDurationMs
    End Function
End Class
End Namespace
