' Turns motion tokens into timed transition plans, applies the process-wide reduced-motion mode to
' their durations, and routes per-frame animation callbacks through host-scoped frame clocks.
' Every plan builder in DRAVOLIOMotionSystem goes through ResolveEffectiveDurationMs, so a mode
' change affects the next plan built, not plans that already exist. Controls register an owner
' with a clock. Each time the host pumps that clock, it hands one shared millisecond delta to
' every registered consumer and drops consumers that report no further frames or throw. It then
' calls the request-frame callbacks of the rest. Each clock also adds itself to a static
' weak-reference registry, which the aggregate count, unregister-from-all and diagnostic pump
' paths walk.
Imports Privarex.UI.Performance
Imports Privarex.UI.Timing

Namespace Motion
    ''' <summary>
    ''' MASUI-owned motion facade used by reusable controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionSystem
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Guards _reducedMotionMode so the property setter and ResolveEffectiveDurationMs can run
        ''' on different threads; one lock is shared by every caller in the process.
        ''' </summary>
        Private Shared ReadOnly s_syncRoot As New Object()
        Private Shared _reducedMotionMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion

        ''' <summary>
        ''' Read each time a plan is built; changing it doesn't alter the effective duration already
        ''' stored in an existing plan or timeline.
        ''' </summary>
        Friend Shared Property ReducedMotionMode As DRAVOLIOMotionReducedMotionMode
            Get
                SyncLock s_syncRoot
                    Return _reducedMotionMode
                End SyncLock
            End Get
            Set(value As DRAVOLIOMotionReducedMotionMode)
                SyncLock s_syncRoot
                    _reducedMotionMode = value
                End SyncLock
            End Set
        End Property
        ''' <summary>
        ''' Every plan builder below starts from the token returned here, before any override or
        ''' reduced-motion cap is applied.
        ''' </summary>
        Friend Shared Function GetToken(id As DRAVOLIOMotionTokenId) As DRAVOLIOMotionToken

            Return DRAVOLIOMotionTokenCatalog.GetToken(id)
        End Function

        Friend Shared Function CreateTransitionPlan(
            tokenId As DRAVOLIOMotionTokenId,
            fromValue As Single,
            toValue As Single) As DRAVOLIOMotionTransitionPlan

            Dim token = GetToken(tokenId)
            ' The reduced-motion cap is resolved once and stored in the plan as its effective
            ' duration, separate from the token's own DurationMs.
            Return New DRAVOLIOMotionTransitionPlan(token, fromValue, toValue, ResolveEffectiveDurationMs(token))
        End Function

        Friend Shared Function CreateTransitionPlan(
            tokenId As DRAVOLIOMotionTokenId,
            fromValue As Single,
            toValue As Single,
            durationMs As Integer,
            easing As DRAVOLIOMotionEasing) As DRAVOLIOMotionTransitionPlan

            ' Duration and easing overrides are applied before the reduced-motion cap, so the cap
            ' still wins: asking for 400 ms on a non-essential token under PreferReducedMotion
            ' yields a 60 ms plan.
            Dim token = GetToken(tokenId).WithDuration(durationMs).WithEasing(easing)
            Return New DRAVOLIOMotionTransitionPlan(token, fromValue, toValue, ResolveEffectiveDurationMs(token))
        End Function

        ''' <summary>
        ''' Shortens a transition in proportion to how much of the full travel it covers, so a
        ''' partial move takes less time than a full one.
        ''' </summary>
        Friend Shared Function CreateDistanceScaledTransitionPlan(
            tokenId As DRAVOLIOMotionTokenId,
            fromValue As Single,
            toValue As Single,
            fullDistance As Single) As DRAVOLIOMotionTransitionPlan

            Dim token = GetToken(tokenId)
            Dim effectiveDurationMs = ResolveEffectiveDurationMs(token)
            ' Absolute values make the direction of travel irrelevant; a negative fullDistance is
            ' treated like its magnitude.
            Dim distance = Math.Abs(fullDistance)
            Dim deltaDistance = Math.Abs(toValue - fromValue)
            ' Scaling is skipped when motion is already off (zero duration) or when either
            ' distance is within 0.0001 of zero, which also keeps the division below from dividing
            ' by zero.
            If effectiveDurationMs > 0 AndAlso distance > 0.0001F AndAlso deltaDistance > 0.0001F Then
                Dim distanceFactor = deltaDistance / distance
                ' Durations are only ever shortened: a move longer than fullDistance keeps the
                ' effective duration. Example: 200 ms, fullDistance 100, from 0 to 25 gives factor
                ' 0.25 and 50 ms.
                If distanceFactor < 1.0F Then
                    ' Max(1, ...) keeps a tiny but non-zero move animated: 200 ms at factor 0.001
                    ' rounds to 0 and is raised to 1 ms.
                    effectiveDurationMs = Math.Max(1, CInt(Math.Round(effectiveDurationMs * CDbl(distanceFactor))))
                End If
            End If

            Return New DRAVOLIOMotionTransitionPlan(token, fromValue, toValue, effectiveDurationMs)
        End Function

        Friend Shared Function CreateTimeline(plan As DRAVOLIOMotionTransitionPlan) As DRAVOLIOMotionTimeline
            Return New DRAVOLIOMotionTimeline(plan)
        End Function

        Friend Shared Function CreateTimeline(
            tokenId As DRAVOLIOMotionTokenId,
            fromValue As Single,
            toValue As Single) As DRAVOLIOMotionTimeline

            ' Builds the plan with the token's own duration and easing, reduced-motion cap
            ' included, and wraps it in a new timeline whose elapsed time starts at zero.
            Return CreateTimeline(CreateTransitionPlan(tokenId, fromValue, toValue))
        End Function

        Friend Shared Function Evaluate(easing As DRAVOLIOMotionEasing, progress As Single) As Single
            Return DRAVOLIOMotionEasingEvaluator.Evaluate(easing, progress)
        End Function

        Friend Shared Function ClampProgress(progress As Single) As Single
            Return DRAVOLIOMotionEasingEvaluator.Clamp01(progress)
        End Function

        Friend Shared Function NormalizeFrameDeltaMs(deltaMs As Integer) As Integer
            Return DRAVOLIOMotionClock.NormalizeDeltaMs(deltaMs)
        End Function

        ''' <summary>
        ''' Gives the eased progress that one frame of deltaMs covers on a 0-to-1 plan for the
        ''' token, with no running elapsed time kept between calls.
        ''' </summary>
        Friend Shared Function ResolveFrameProgress(tokenId As DRAVOLIOMotionTokenId, deltaMs As Integer) As Single
            Dim plan = CreateTransitionPlan(tokenId, 0.0F, 1.0F)
            ' A zero effective duration, such as a non-essential token under
            ' DisableNonEssentialMotion, jumps straight to the end.
            If plan.EffectiveDurationMs <= 0 Then
                Return 1.0F
            End If

            ' The normalized delta is floored at 1 ms before dividing; a 16 ms delta against a 160
            ' ms duration gives 0.1, which then passes through the token's easing.
            Dim normalized = CSng(Math.Max(1, NormalizeFrameDeltaMs(deltaMs))) / CSng(plan.EffectiveDurationMs)
            Return Evaluate(plan.Token.Easing, normalized)
        End Function

        ''' <summary>
        ''' The caller keeps elapsedMs across frames and passes it by reference; each call adds the
        ''' normalized delta, caps the total at the effective duration and returns the eased
        ''' progress for that total.
        ''' </summary>
        Friend Shared Function AdvanceScalarProgress(tokenId As DRAVOLIOMotionTokenId, ByRef elapsedMs As Integer, deltaMs As Integer) As Single
            Dim plan = CreateTransitionPlan(tokenId, 0.0F, 1.0F)
            If plan.EffectiveDurationMs <= 0 Then
                ' While motion is off, the caller's counter is reset to 0 and the result jumps to
                ' 1.
                elapsedMs = 0
                Return 1.0F
            End If

            elapsedMs += NormalizeFrameDeltaMs(deltaMs)
            ' Example: duration 100, elapsedMs 90 and a normalized delta of 16 give 106, which is
            ' capped at 100, so progress is exactly 1.
            If elapsedMs > plan.EffectiveDurationMs Then
                elapsedMs = plan.EffectiveDurationMs
            End If

            Dim normalized = CSng(elapsedMs) / CSng(plan.EffectiveDurationMs)
            Return Evaluate(plan.Token.Easing, normalized)
        End Function

        ''' <summary>
        ''' A clock passed in explicitly takes precedence. Otherwise the clock is resolved from the
        ''' owner, and if none is found a diagnostic is reported and nothing is registered.
        ''' </summary>
        Friend Shared Sub RegisterFrameConsumer(owner As Object, consumerName As String, requestFrame As System.Action, advanceFrame As Func(Of Integer, Boolean), Optional motionFrameClock As DRAVOLIOMotionFrameClock = Nothing)
            Dim frameClock As DRAVOLIOMotionFrameClock = If(motionFrameClock, ResolveFrameClockForOwner(owner))
            If frameClock Is Nothing Then
                ReportDroppedFrameConsumer(owner, consumerName)
                Return
            End If

            ' Registering the same owner again on the same clock replaces its previous callbacks.
            frameClock.Register(owner, consumerName, requestFrame, advanceFrame)
        End Sub

        Friend Shared Sub UnregisterFrameConsumer(owner As Object)
            ' Removes the owner from every live clock in the registry, so the caller doesn't need
            ' to know which clock it registered with.
            DRAVOLIOMotionFrameClock.UnregisterFromAll(owner)
        End Sub

        ''' <summary>
        ''' Counts span every live registered clock, including clocks of other hosts.
        ''' </summary>
        Friend Shared Function HasActiveFrameConsumers() As Boolean
            Return DRAVOLIOMotionFrameClock.AggregateHasActiveConsumers()
        End Function

        Friend Shared Function ActiveFrameConsumerCount() As Integer
            Return DRAVOLIOMotionFrameClock.AggregateActiveConsumerCount()
        End Function

        Friend Shared Function AdvanceScheduledFrameConsumers() As Boolean
            ' Diagnostic/legacy route: pump every live known clock. Owner-aware visual
            ' code should prefer the overload that takes an owner-resolved clock.
            Return DRAVOLIOMotionFrameClock.AdvanceAllKnownClocksForDiagnostics()
        End Function

        ''' <summary>
        ''' Pumps only the given clock; a missing clock counts as having no further frames.
        ''' </summary>
        Friend Shared Function AdvanceScheduledFrameConsumers(motionFrameClock As DRAVOLIOMotionFrameClock) As Boolean
            If motionFrameClock Is Nothing Then Return False
            Return motionFrameClock.AdvanceScheduledAnimations()
        End Function

        Friend Shared Function CreateTimelineRunner(owner As Object,
                                                    consumerName As String,
                                                    plan As DRAVOLIOMotionTransitionPlan,
                                                    requestFrame As System.Action,
                                                    applyFrame As Action(Of DRAVOLIOMotionFrame),
                                                    Optional completed As Action(Of DRAVOLIOMotionFrame) = Nothing,
                                                    Optional motionFrameClock As DRAVOLIOMotionFrameClock = Nothing) As DRAVOLIOMotionTimelineRunner
            Return New DRAVOLIOMotionTimelineRunner(owner, consumerName, plan, requestFrame, applyFrame, completed, motionFrameClock)
        End Function


        ''' <summary>
        ''' Only DRAVOLIOControlBase owners can resolve a clock. Every other owner gets Nothing, which
        ''' makes RegisterFrameConsumer drop the registration.
        ''' </summary>
        Friend Shared Function ResolveFrameClockForOwner(owner As Object) As DRAVOLIOMotionFrameClock
            If owner Is Nothing Then Return Nothing

            Dim ownerControl = TryCast(owner, Privarex.UI.Controls.DRAVOLIOControlBase)
            If ownerControl IsNot Nothing Then
                Return ownerControl.TryGetMotionFrameClockInternal()
            End If

            Return Nothing
        End Function
        Private Shared Sub ReportDroppedFrameConsumer(owner As Object, consumerName As String)
            ' A null owner or null name is replaced with a placeholder so the message can always
            ' be built.
            Dim ownerType = If(owner Is Nothing, "<null>", owner.GetType().FullName)
            Dim safeConsumerName = If(consumerName, String.Empty)
            ' The exception is built but not thrown here. It goes to the diagnostics silencer with
            ' a fixed category key, and the registration is simply skipped.
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                New InvalidOperationException("Motion frame consumer '" & safeConsumerName & "' for owner '" & ownerType & "' was not registered because no host-scoped DRAVOLIOMotionFrameClock was available."),
                "DRAVOLIOMotionSystem.MissingHostFrameClock",
                "ReportDroppedFrameConsumer")
        End Sub

        Friend Shared Function EvaluateReadiness() As DRAVOLIOMotionReadinessReport
            Return DRAVOLIOMotionReadinessGate.Evaluate()
        End Function
        ''' <summary>
        ''' Applies the reduced-motion caps to a token's duration. A null token yields 0, which the
        ''' callers above treat as an instant jump.
        ''' </summary>
        Friend Shared Function ResolveEffectiveDurationMs(token As DRAVOLIOMotionToken) As Integer
            If token Is Nothing Then Return 0

            Dim reducedMode As DRAVOLIOMotionReducedMotionMode
            ' The mode is copied once under the lock, so a single call decides on one consistent
            ' value even if another thread changes it meanwhile.
            SyncLock s_syncRoot
                reducedMode = _reducedMotionMode
            End SyncLock

            Select Case reducedMode
                ' Everything still moves, but briefly: an essential 300 ms token becomes 120 ms
                ' and a non-essential one becomes 60 ms; shorter tokens keep their own duration.
                Case DRAVOLIOMotionReducedMotionMode.PreferReducedMotion
                    If token.IsEssential Then
                        Return Math.Min(token.DurationMs, 120)
                    End If

                    Return Math.Min(token.DurationMs, 60)

                ' Non-essential motion is switched off entirely (0 ms), while essential motion is
                ' capped at 80 ms.
                Case DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion
                    If Not token.IsEssential Then
                        Return 0
                    End If

                    Return Math.Min(token.DurationMs, 80)
            End Select

            ' FullMotion, and any mode not listed above, uses the token's duration unchanged.
            Return token.DurationMs
        End Function


    End Class

    ''' <summary>
    ''' MASUI-owned frame clock seam. Hosts pump registered consumers through this
    ''' object, while controls remain decoupled from the concrete clock source.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionFrameClock
        Implements IDisposable

        ''' <summary>
        ''' One registration holding a single owner's callbacks. The advance loop compares these
        ''' objects by reference to detect whether an owner re-registered while its callback ran.
        ''' </summary>
        Private NotInheritable Class RegisteredMotionConsumer
            Friend Sub New(owner As Object, consumerName As String, requestFrame As System.Action, advanceFrame As Func(Of Integer, Boolean))
                Me.Owner = owner
                Me.ConsumerName = If(consumerName, String.Empty)
                Me.RequestFrame = requestFrame
                Me.AdvanceFrame = advanceFrame
            End Sub

            Friend ReadOnly Property Owner As Object
            Friend ReadOnly Property ConsumerName As String
            Friend ReadOnly Property RequestFrame As System.Action
            Friend ReadOnly Property AdvanceFrame As Func(Of Integer, Boolean)
        End Class
        ''' <summary>
        ''' Guards _consumers, _lastTimestamp and _disposed; consumer callbacks are invoked only
        ''' after it has been released.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object()
        Private ReadOnly _consumers As New List(Of RegisteredMotionConsumer)()
        Private ReadOnly _clockName As String
        ''' <summary>
        ''' Tick stamp of the previous pump. 0 means there is no baseline; it is reset to 0 whenever
        ''' the consumer list becomes empty or the clock is disposed.
        ''' </summary>
        Private _lastTimestamp As Long
        Private _disposed As Boolean

        Private Shared ReadOnly s_registrySyncRoot As New Object()
        ''' <summary>
        ''' Weak references let clocks be collected without explicit removal; dead entries are
        ''' pruned on each registration and each snapshot.
        ''' </summary>
        Private Shared ReadOnly s_knownClocks As New List(Of WeakReference(Of DRAVOLIOMotionFrameClock))()

        Friend Sub New(Optional clockName As String = Nothing)
            ' A blank or whitespace name falls back to the type name; any other name is trimmed.
            _clockName = If(String.IsNullOrWhiteSpace(clockName), NameOf(DRAVOLIOMotionFrameClock), clockName.Trim())
            ' Because the clock registers itself in the constructor, the static aggregate and
            ' diagnostic paths see it from creation until it is collected, including after
            ' Dispose.
            RegisterKnownClock(Me)
        End Sub

        Friend ReadOnly Property ClockName As String
            Get
                Return _clockName
            End Get
        End Property

        Friend Sub Register(owner As Object, consumerName As String, requestFrame As System.Action, advanceFrame As Func(Of Integer, Boolean))
            ' An incomplete registration is ignored without raising an error.
            If owner Is Nothing OrElse requestFrame Is Nothing OrElse advanceFrame Is Nothing Then Return

            Dim shouldRequestInitialFrame As Boolean = False
            SyncLock _syncRoot
                ' A disposed clock accepts no new consumers and requests no initial frame.
                If _disposed Then Return
                ' Keeps at most one entry per owner. The old entry is removed first, so a
                ' re-registration replaces the callbacks and any in-flight advance of the old
                ' entry becomes a no-op.
                RemoveConsumerLocked(owner)
                _consumers.Add(New RegisteredMotionConsumer(owner, consumerName, requestFrame, advanceFrame))
                ' The first consumer after an idle period sets the baseline, so the first pump
                ' measures time from registration rather than from an old stamp.
                If _lastTimestamp <= 0L Then
                    _lastTimestamp = DRAVOLIOVisualClock.Timestamp()
                End If
                shouldRequestInitialFrame = True
            End SyncLock

            ' The initial frame request runs outside the lock. The disposed check is repeated
            ' because Dispose may have run on another thread in between.
            If shouldRequestInitialFrame AndAlso Not IsDisposedSnapshot() Then
                RequestFrameSafe(requestFrame)
            End If
        End Sub

        Friend Sub Unregister(owner As Object)
            If owner Is Nothing Then Return

            SyncLock _syncRoot
                RemoveConsumerLocked(owner)
                ' An empty clock drops its baseline so the next registration starts timing afresh.
                If _consumers.Count = 0 Then
                    _lastTimestamp = 0L
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike Dispose, this leaves the clock usable, and it accepts new registrations
        ''' afterwards.
        ''' </summary>
        Friend Sub UnregisterAll()
            SyncLock _syncRoot
                _consumers.Clear()
                _lastTimestamp = 0L
            End SyncLock
        End Sub

        Friend Function HasActiveConsumers() As Boolean
            SyncLock _syncRoot
                Return _consumers.Count > 0
            End SyncLock
        End Function

        Friend Function ActiveConsumerCount() As Integer
            SyncLock _syncRoot
                Return _consumers.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' One pump gives every consumer the same delta since the previous pump and removes those
        ''' that return False or throw. The survivors' frame requests are issued after all advances
        ''' finish, and the result is True when at least one consumer wants another frame.
        ''' </summary>
        Friend Function AdvanceScheduledAnimations() As Boolean
            Dim consumersSnapshot As List(Of RegisteredMotionConsumer)
            SyncLock _syncRoot
                If _disposed OrElse _consumers.Count = 0 Then Return False
                ' The loop iterates a copy, so callbacks may register or unregister owners without
                ' invalidating it.
                consumersSnapshot = New List(Of RegisteredMotionConsumer)(_consumers)
            End SyncLock

            ' The delta is measured once per pump, before any callback runs, so all consumers
            ' share it.
            Dim deltaMs = ComputeDeltaMs()
            Dim requestFrames As New List(Of System.Action)()
            Dim activeConsumerCount As Integer = 0
            ' Start of the pump's own cost measurement, reported to the performance system below.
            Dim stopwatchStartTicks = DRAVOLIOVisualClock.Timestamp()
            For Each consumer In consumersSnapshot
                If consumer Is Nothing Then Continue For
                If IsDisposedSnapshot() Then Exit For
                ' Skips entries removed or replaced by an earlier consumer's callback in this same
                ' pump.
                If Not IsConsumerStillRegistered(consumer.Owner, consumer) Then Continue For

                Dim hasAdditionalFrame = False
                Try
                    hasAdditionalFrame = consumer.AdvanceFrame.Invoke(deltaMs)
                Catch ex As System.Exception
                    ' An exception from one consumer is reported and the consumer is treated as
                    ' finished, so the other consumers still advance.
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(AdvanceScheduledAnimations))
                    hasAdditionalFrame = False
                End Try

                SyncLock _syncRoot
                    If _disposed Then
                        hasAdditionalFrame = False
                    End If

                    ' Re-read under the lock, because the callback may have unregistered or
                    ' re-registered its own owner.
                    Dim currentConsumer = FindConsumerLocked(consumer.Owner)
                    If Not hasAdditionalFrame Then
                        ' Only the exact entry that just ran is removed; if the owner
                        ' re-registered during its callback, the new entry survives.
                        If currentConsumer IsNot Nothing AndAlso ReferenceEquals(currentConsumer, consumer) Then
                            RemoveConsumerLocked(consumer.Owner)
                        End If
                        Continue For
                    End If

                    ' Frame requests are collected only for entries that are still current, so the
                    ' callback of a replaced registration is not invoked.
                    If currentConsumer IsNot Nothing AndAlso ReferenceEquals(currentConsumer, consumer) Then
                        activeConsumerCount += 1
                        If currentConsumer.RequestFrame IsNot Nothing Then
                            requestFrames.Add(currentConsumer.RequestFrame)
                        End If
                    End If
                End SyncLock
            Next

            ' With nothing left running and an empty list, the baseline is cleared so a later
            ' registration doesn't receive the idle gap as one huge delta.
            If activeConsumerCount = 0 Then
                SyncLock _syncRoot
                    If _consumers.Count = 0 Then
                        _lastTimestamp = 0L
                    End If
                End SyncLock
            End If

            Dim elapsedMs = ComputeElapsedMs(stopwatchStartTicks)
            DRAVOLIOPerformanceSystem.RecordMotionFrameClockAdvance(activeConsumerCount, elapsedMs)

            ' Requests run after the lock is released and after every consumer has advanced, and
            ' they stop as soon as the clock is disposed.
            If Not IsDisposedSnapshot() Then
                For Each requestFrame In requestFrames
                    If IsDisposedSnapshot() Then Exit For
                    RequestFrameSafe(requestFrame)
                Next
            End If

            Return activeConsumerCount > 0 AndAlso Not IsDisposedSnapshot()
        End Function

        ''' <summary>
        ''' Calling this again does nothing. The clock stays in the static registry until collected,
        ''' but with no consumers it adds zero to the counts and its pump returns False.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _syncRoot
                If _disposed Then Return
                _disposed = True
                _consumers.Clear()
                _lastTimestamp = 0L
            End SyncLock
        End Sub

        Friend Shared Function AggregateHasActiveConsumers() As Boolean
            Return AggregateActiveConsumerCount() > 0
        End Function

        ''' <summary>
        ''' Sums over a snapshot, so clocks created or collected during the loop don't disturb the
        ''' iteration.
        ''' </summary>
        Friend Shared Function AggregateActiveConsumerCount() As Integer
            Dim knownClocksSnapshot = SnapshotKnownClocks()
            Dim activeConsumerCount As Integer = 0
            For Each clock In knownClocksSnapshot
                If clock Is Nothing Then Continue For
                activeConsumerCount += clock.ActiveConsumerCount()
            Next
            Return activeConsumerCount
        End Function

        Friend Shared Sub UnregisterFromAll(owner As Object)
            If owner Is Nothing Then Return

            Dim knownClocksSnapshot = SnapshotKnownClocks()
            For Each clock In knownClocksSnapshot
                If clock Is Nothing Then Continue For
                clock.Unregister(owner)
            Next
        End Sub

        Friend Shared Function AdvanceAllKnownClocksForDiagnostics() As Boolean
            Dim knownClocksSnapshot = SnapshotKnownClocks()
            Dim advancedAny As Boolean = False
            For Each clock In knownClocksSnapshot
                If clock Is Nothing Then Continue For
                ' The clock call comes first in the OrElse, so every clock is pumped even after an
                ' earlier one has returned True.
                advancedAny = clock.AdvanceScheduledAnimations() OrElse advancedAny
            Next
            Return advancedAny
        End Function

        ''' <summary>
        ''' Swaps the stored tick stamp for the current one under the lock and converts the
        ''' difference to milliseconds, which also sets the baseline for the next pump.
        ''' </summary>
        Private Function ComputeDeltaMs() As Integer
            Dim elapsedTicks = DRAVOLIOVisualClock.Timestamp()
            Dim previousTicks As Long
            SyncLock _syncRoot
                previousTicks = _lastTimestamp
                _lastTimestamp = elapsedTicks
            End SyncLock
            Return DRAVOLIOVisualClock.TimestampDeltaMilliseconds(previousTicks, elapsedTicks)
        End Function

        Private Shared Function ComputeElapsedMs(startTick As Long) As Double
            Return DRAVOLIOVisualClock.ElapsedMilliseconds(startTick)
        End Function

        Private Sub RemoveConsumerLocked(owner As Object)
            ' Walks backwards so RemoveAt doesn't shift entries not yet visited, and removes every
            ' entry whose owner is the same object by reference, not by Equals.
            For index As Integer = _consumers.Count - 1 To 0 Step -1
                Dim existing = _consumers(index)
                If existing IsNot Nothing AndAlso ReferenceEquals(existing.Owner, owner) Then
                    _consumers.RemoveAt(index)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the first entry whose owner is the same object; callers hold _syncRoot.
        ''' </summary>
        Private Function FindConsumerLocked(owner As Object) As RegisteredMotionConsumer
            For Each consumer In _consumers
                If consumer IsNot Nothing AndAlso ReferenceEquals(consumer.Owner, owner) Then
                    Return consumer
                End If
            Next

            Return Nothing
        End Function

        Private Function IsDisposedSnapshot() As Boolean
            SyncLock _syncRoot
                Return _disposed
            End SyncLock
        End Function

        ''' <summary>
        ''' True only while the clock is not disposed and the owner's current entry is this exact
        ''' object.
        ''' </summary>
        Private Function IsConsumerStillRegistered(owner As Object, expectedConsumer As RegisteredMotionConsumer) As Boolean
            If owner Is Nothing OrElse expectedConsumer Is Nothing Then Return False
            SyncLock _syncRoot
                If _disposed Then Return False
                Return ReferenceEquals(FindConsumerLocked(owner), expectedConsumer)
            End SyncLock
        End Function

        ''' <summary>
        ''' An exception from a request callback is reported and swallowed, so it aborts neither
        ''' Register nor the remaining requests of a pump.
        ''' </summary>
        Private Shared Sub RequestFrameSafe(requestFrame As System.Action)
            Try
                requestFrame.Invoke()
            Catch ex As System.Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(RequestFrameSafe))
            End Try
        End Sub


        Private Shared Sub RegisterKnownClock(clock As DRAVOLIOMotionFrameClock)
            If clock Is Nothing Then Return
            SyncLock s_registrySyncRoot
                PruneDeadKnownClocksLocked()
                s_knownClocks.Add(New WeakReference(Of DRAVOLIOMotionFrameClock)(clock))
            End SyncLock
        End Sub

        Private Shared Function SnapshotKnownClocks() As List(Of DRAVOLIOMotionFrameClock)
            Dim snapshot As New List(Of DRAVOLIOMotionFrameClock)()
            SyncLock s_registrySyncRoot
                ' Walks backwards so dead or null references are removed in place. Live clocks are
                ' gathered newest first as strong references that stay alive for the caller's
                ' loop.
                For index As Integer = s_knownClocks.Count - 1 To 0 Step -1
                    Dim reference = s_knownClocks(index)
                    Dim clock As DRAVOLIOMotionFrameClock = Nothing
                    If reference Is Nothing OrElse Not reference.TryGetTarget(clock) Then
                        s_knownClocks.RemoveAt(index)
                        Continue For
                    End If
                    If clock IsNot Nothing Then snapshot.Add(clock)
                Next
            End SyncLock
            Return snapshot
        End Function

        Private Shared Sub PruneDeadKnownClocksLocked()
            For index As Integer = s_knownClocks.Count - 1 To 0 Step -1
                Dim reference = s_knownClocks(index)
                Dim clock As DRAVOLIOMotionFrameClock = Nothing
                If reference Is Nothing OrElse Not reference.TryGetTarget(clock) Then
                    s_knownClocks.RemoveAt(index)
                End If
            Next
        End Sub
    End Class
End Namespace
