' Runs the open and close animations for float lifecycle records and reports back to the caller
' when each ends. Each run builds a 0-to-1 motion plan from the record's presentation, seeds the
' record's transition visual, and registers a timeline runner keyed by record. The runner's frame
' callback turns progress into opacity, scale, slide offsets and an origin point. The completion
' callback finishes only if that runner is still the record's current one, so a replaced, canceled
' or shut-down runner never reports. The runner map and shutdown flag are shared under one lock;
' after Shutdown no new runner is accepted and every caller still gets its completion callback.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion
Imports SkiaSharp

Namespace FloatRuntime

    '''------------------------------------------------------------------------------------------------
    ''' Purpose   : Executes lightweight motion transitions for float lifecycle records through the
    '''             shared motion runtime.
    ''' Inputs    : A frame request callback and a motion frame clock may be supplied through the
    '''             constructor.
    ''' Outputs   : Active transition records keep transient transition visual data until the
    '''             timeline completes or the transition is canceled.
    ''' Notes     : This engine never mutates presentation state and never draws. It only owns timeline
    '''             runners, drives a small shell transition visual state, and reports completion back
    '''             to the float runtime or retained host.
    ''' Created   : 2026/04/23
    ''' Updated   : 2026/04/23
    '''------------------------------------------------------------------------------------------------
    Friend NotInheritable Class DRAVOLIOFloatTransitionEngine
        Implements IDisposable

        #Region "Variables"
        ''' <summary>
        ''' Passed to every runner it creates; the constructor swaps Nothing for a no-op, so it is
        ''' never null.
        ''' </summary>
        Private ReadOnly _requestFrame As Action
        ''' <summary>
        ''' Passed through unchanged to each runner and may be Nothing.
        ''' </summary>
        Private ReadOnly _motionFrameClock As DRAVOLIOMotionFrameClock
        ''' <summary>
        ''' Guards both the runner map and the shutdown flag; runner Dispose calls happen after this
        ''' lock is released.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object
        ''' <summary>
        ''' Holds at most one runner per record; a new open or close on the same record replaces and
        ''' disposes the old one. Callbacks compare against this map by reference to tell whether
        ''' their runner is still current.
        ''' </summary>
        Private ReadOnly _activeRunnersByRecord As New Dictionary(Of DRAVOLIOFloatLifecycleRecord, DRAVOLIOMotionTimelineRunner)
        ''' <summary>
        ''' Set once by Shutdown and never reset, so the engine cannot be reused afterwards.
        ''' </summary>
        Private _shutdown As Boolean
        #End Region

        #Region "Construct/Destructor"
        ''' <summary>
        ''' A missing frame-request callback becomes an empty lambda, so runners can invoke it
        ''' without a null check.
        ''' </summary>
        Friend Sub New(Optional requestFrame As Action = Nothing, Optional motionFrameClock As DRAVOLIOMotionFrameClock = Nothing)
            _requestFrame = If(requestFrame, Sub()
                                                 Return
                                             End Sub)
            _motionFrameClock = motionFrameClock
        End Sub
        #End Region

        #Region "Properties Procedures"
        ''' <summary>
        ''' Read under the lock; a runner that finished or failed to run has already been removed,
        ''' so it is not counted.
        ''' </summary>
        Friend ReadOnly Property ActiveTransitionCount() As Integer
            Get
                SyncLock _syncRoot
                    Return _activeRunnersByRecord.Count
                End SyncLock
            End Get
        End Property
        #End Region

        #Region "Methods"
        ''' <summary>
        ''' Plays the opening animation for a record and invokes onCompleted exactly once on each
        ''' path shown: at once when there is nothing to animate, or from the runner's completion
        ''' when it is still current.
        ''' </summary>
        Friend Sub RunOpenTransition(ByVal [record] As DRAVOLIOFloatLifecycleRecord, ByVal onCompleted As Action)
            ' A null record or a shut-down engine still completes the caller, so lifecycle code
            ' waiting on the callback does not stall.
            If ([record] Is Nothing) Then
                Complete(onCompleted)
                Return
            End If

            If (IsShutdown) Then
                Complete(onCompleted)
                Return
            End If

            ' When the record has no presentation, a default one is used.
            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation([record])
            ' The plan always runs progress from 0 to 1; easing and duration come from the
            ' presentation.
            Dim plan As DRAVOLIOMotionTransitionPlan = CreateMotionPlan(DRAVOLIOMotionTokenId.FloatOpen,
                                                                   presentation.DurationMs,
                                                                   presentation.Easing)
            ' Uses the plan's effective duration rather than the requested one, so a plan that
            ' reduces the duration to zero also skips the animation.
            If (ShouldCompleteImmediately(presentation.Transition, plan.EffectiveDurationMs)) Then
                ' Any running transition on this record is stopped first so its callbacks cannot
                ' overwrite the final state.
                CancelTransitionFor([record])
                ' Applying the end state and then clearing it leaves an opened float with no
                ' transient visual, the same end result as the animated path.
                ApplyTransitionVisual([record],
                                      presentation.Transition,
                                      1.0F,
                                      True)
                [record].ClearTransitionVisual()
                Complete(onCompleted)
                Return
            End If

            ' Seeds progress 0 before the runner starts so the first drawn frame is already faded,
            ' shrunk or offset instead of showing the float at full presence.
            ApplyTransitionVisual([record],
                                  presentation.Transition,
                                  0.0F,
                                  True)

            ' Declared before the assignment so the two lambdas capture this variable and can
            ' compare the created runner by reference against the map.
            Dim runner As DRAVOLIOMotionTimelineRunner = Nothing
            runner = DRAVOLIOMotionSystem.CreateTimelineRunner([record],
                                                          "DRAVOLIOFloatTransitionEngine.Open",
                                                          plan,
                                                          _requestFrame,
                                                          Sub(frame As DRAVOLIOMotionFrame)
                                                              ' A null frame carries no progress value and is
                                                              ' skipped.
                                                              If (frame Is Nothing) Then
                                                                  Return
                                                              End If

                                                              ' Frames from a runner that was canceled, replaced
                                                              ' or shut down are dropped so they cannot overwrite
                                                              ' a newer transition's visual.
                                                              If (Not IsRunnerCurrent([record], runner)) Then
                                                                  Return
                                                              End If

                                                              ApplyTransitionVisual([record],
                                                                                    presentation.Transition,
                                                                                    frame.Value,
                                                                                    True)
                                                          End Sub,
                                                          Sub(frame As DRAVOLIOMotionFrame)
                                                              ' Removes the runner and continues only when it is
                                                              ' still current and the engine is running, so a
                                                              ' stale runner never calls onCompleted a second
                                                              ' time.
                                                              If (Not RemoveRunnerIfCurrent([record], runner)) Then
                                                                  Return
                                                              End If

                                                              ' Forces the exact end state, since the last frame's
                                                              ' value may not be exactly 1.
                                                              ApplyTransitionVisual([record],
                                                                                    presentation.Transition,
                                                                                    1.0F,
                                                                                    True)
                                                              ' Opening ends with the transient visual cleared,
                                                              ' leaving the float drawn normally.
                                                              [record].ClearTransitionVisual()
                                                              Complete(onCompleted)
                                                          End Sub,
                                                          _motionFrameClock)
            ' Shutdown can happen between the IsShutdown check and this point. A rejected runner
            ' is disposed, the seeded visual is cleared, and the caller still gets its callback.
            If (Not AttachRunner([record],
                                 runner)) Then
                ' The runner was never registered, so it is disposed here because nothing else
                ' holds it.
                runner.Dispose()
                [record].ClearTransitionVisual()
                Complete(onCompleted)
                Return
            End If

            ' Registration happens before Start so frames arriving during Start pass the
            ' IsRunnerCurrent check.
            runner.Start()
            ' If the runner is not running after Start, its map entry is dropped so it does not
            ' stay counted as active.
            If (Not runner.IsRunning) Then
                RemoveRunnerIfCurrent([record], runner)
            End If
        End Sub

        ''' <summary>
        ''' Mirrors RunOpenTransition using CloseTransition and the FloatClose token; the visual
        ''' runs from full presence to none and is not cleared at the end.
        ''' </summary>
        Friend Sub RunCloseTransition(ByVal [record] As DRAVOLIOFloatLifecycleRecord, ByVal onCompleted As Action)
            If ([record] Is Nothing) Then
                Complete(onCompleted)
                Return
            End If

            If (IsShutdown) Then
                Complete(onCompleted)
                Return
            End If

            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation([record])
            Dim plan As DRAVOLIOMotionTransitionPlan = CreateMotionPlan(DRAVOLIOMotionTokenId.FloatClose,
                                                                   presentation.DurationMs,
                                                                   presentation.Easing)
            ' The immediate path sets presence 0 and keeps it, so a faded or scaled float stays
            ' hidden until the caller removes it.
            If (ShouldCompleteImmediately(presentation.CloseTransition, plan.EffectiveDurationMs)) Then
                CancelTransitionFor([record])
                ApplyTransitionVisual([record],
                                      presentation.CloseTransition,
                                      1.0F,
                                      False)
                Complete(onCompleted)
                Return
            End If

            ' Progress 0 on close means full presence; the float starts from its fully shown
            ' state.
            ApplyTransitionVisual([record],
                                  presentation.CloseTransition,
                                  0.0F,
                                  False)

            Dim runner As DRAVOLIOMotionTimelineRunner = Nothing
            runner = DRAVOLIOMotionSystem.CreateTimelineRunner([record],
                                                          "DRAVOLIOFloatTransitionEngine.Close",
                                                          plan,
                                                          _requestFrame,
                                                          Sub(frame As DRAVOLIOMotionFrame)
                                                              If (frame Is Nothing) Then
                                                                  Return
                                                              End If

                                                              If (Not IsRunnerCurrent([record], runner)) Then
                                                                  Return
                                                              End If

                                                              ApplyTransitionVisual([record],
                                                                                    presentation.CloseTransition,
                                                                                    frame.Value,
                                                                                    False)
                                                          End Sub,
                                                          Sub(frame As DRAVOLIOMotionFrame)
                                                              ' Completion only proceeds when this runner is still
                                                              ' the record's current one and the engine has not
                                                              ' shut down.
                                                              If (Not RemoveRunnerIfCurrent([record], runner)) Then
                                                                  Return
                                                              End If

                                                              ' Leaves the final closing state in place; a close
                                                              ' with Fade ends at opacity 0 rather than cleared.
                                                              ApplyTransitionVisual([record],
                                                                                    presentation.CloseTransition,
                                                                                    1.0F,
                                                                                    False)
                                                              Complete(onCompleted)
                                                          End Sub,
                                                          _motionFrameClock)
            If (Not AttachRunner([record],
                                 runner)) Then
                ' Unlike the open path, the seeded full-presence visual is left on the record
                ' here.
                runner.Dispose()
                Complete(onCompleted)
                Return
            End If

            runner.Start()
            If (Not runner.IsRunning) Then
                RemoveRunnerIfCurrent([record], runner)
            End If
        End Sub

        ''' <summary>
        ''' Stops and forgets any runner for the record without calling any completion callback,
        ''' then clears the record's transient visual even if no runner was found.
        ''' </summary>
        Friend Sub CancelTransitionFor([record] As DRAVOLIOFloatLifecycleRecord)
            If ([record] Is Nothing) Then
                Return
            End If

            Dim runner As DRAVOLIOMotionTimelineRunner = Nothing

            ' The entry is removed under the lock, and the runner is disposed after the lock is
            ' released.
            SyncLock _syncRoot
                If (_activeRunnersByRecord.TryGetValue([record],
                                                      runner)) Then
                    _activeRunnersByRecord.Remove([record])
                End If
            End SyncLock

            If (runner IsNot Nothing) Then
                runner.Dispose()
            End If

            ' Cleared after disposal so a late frame from the old runner cannot set the visual
            ' again; frame callbacks also fail the currency check once the entry is gone.
            [record].ClearTransitionVisual()
        End Sub

        ''' <summary>
        ''' Can be called more than once; only the first call disposes runners and clears visuals.
        ''' </summary>
        Friend Sub Shutdown()
            Dim runnersToDispose As List(Of DRAVOLIOMotionTimelineRunner) = Nothing
            Dim recordsToClear As List(Of DRAVOLIOFloatLifecycleRecord) = Nothing

            ' The map is copied and emptied under the lock, so callbacks running concurrently see
            ' the runner as no longer current and skip completion.
            SyncLock _syncRoot
                If (_shutdown) Then
                    Return
                End If

                _shutdown = True
                ' Runners and their records are copied into lists so disposal and clearing can run
                ' after the lock is released.
                runnersToDispose = New List(Of DRAVOLIOMotionTimelineRunner)(_activeRunnersByRecord.Values)
                recordsToClear = New List(Of DRAVOLIOFloatLifecycleRecord)(_activeRunnersByRecord.Keys)
                _activeRunnersByRecord.Clear()
            End SyncLock

            ' Each runner is disposed in its own Try, so one failing Dispose does not stop the
            ' rest or the visual clearing below.
            If (runnersToDispose IsNot Nothing) Then
                For Each runner As DRAVOLIOMotionTimelineRunner In runnersToDispose
                    If (runner Is Nothing) Then
                        Continue For
                    End If

                    Try
                        runner.Dispose()
                    Catch ex As Exception
                        ' PLATFORM-EXPECTED: transition runners may already be disposing while
                        ' shell shutdown clears the engine; transition teardown must stay
                        ' silent.
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex,
                                                                   "DRAVOLIOFloatTransitionEngine.Shutdown",
                                                                   NameOf(Shutdown))
                    End Try
                Next
            End If

            ' Records are cleared after their runners are disposed, so a disposed runner's frame
            ' cannot restore the visual.
            If (recordsToClear IsNot Nothing) Then
                For Each [record] As DRAVOLIOFloatLifecycleRecord In recordsToClear
                    If ([record] Is Nothing) Then
                        Continue For
                    End If

                    [record].ClearTransitionVisual()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Disposal is the same as Shutdown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Shutdown()
        End Sub

        ''' <summary>
        ''' Registers the runner as the record's current one, returning False if the engine has shut
        ''' down or either argument is null. An earlier runner for the same record is replaced and
        ''' then disposed after the lock is released.
        ''' </summary>
        Private Function AttachRunner(ByVal [record] As DRAVOLIOFloatLifecycleRecord,
                                      ByVal runner As DRAVOLIOMotionTimelineRunner) As Boolean
            If ([record] Is Nothing OrElse runner Is Nothing) Then
                Return False
            End If

            Dim previous As DRAVOLIOMotionTimelineRunner = Nothing

            ' The shutdown check and the insert happen under the same lock, so no runner can be
            ' added after Shutdown has emptied the map.
            SyncLock _syncRoot
                If (_shutdown) Then
                    Return False
                End If

                ' The old entry is read before it is overwritten so it can be disposed afterwards.
                If (_activeRunnersByRecord.TryGetValue([record],
                                                      previous)) Then
                    _activeRunnersByRecord.Remove([record])
                End If

                _activeRunnersByRecord([record]) = runner
            End SyncLock

            ' The reference check keeps a runner from being disposed when the same instance is
            ' attached twice.
            If (previous IsNot Nothing AndAlso Not Object.ReferenceEquals(previous,
                                                                          runner)) Then
                previous.Dispose()
            End If

            Return True
        End Function

        ''' <summary>
        ''' True only when the engine is running and the map holds this exact runner instance for
        ''' the record; used by frame callbacks to ignore stale runners.
        ''' </summary>
        Private Function IsRunnerCurrent(ByVal [record] As DRAVOLIOFloatLifecycleRecord,
                                         ByVal runner As DRAVOLIOMotionTimelineRunner) As Boolean
            If ([record] Is Nothing OrElse runner Is Nothing) Then
                Return False
            End If

            SyncLock _syncRoot
                If (_shutdown) Then
                    Return False
                End If

                Dim current As DRAVOLIOMotionTimelineRunner = Nothing
                ' Reference equality matters here: a newer runner for the same record is a
                ' different instance, so an older runner's frames fail this test.
                Return _activeRunnersByRecord.TryGetValue([record],
                                                         current) AndAlso
                       Object.ReferenceEquals(current,
                                              runner)
            End SyncLock
        End Function

        ''' <summary>
        ''' Removes the entry only when it still holds this exact runner, so a newer runner's entry
        ''' is never removed by a stale one.
        ''' </summary>
        Private Function RemoveRunnerIfCurrent(ByVal [record] As DRAVOLIOFloatLifecycleRecord,
                                               ByVal runner As DRAVOLIOMotionTimelineRunner) As Boolean
            If ([record] Is Nothing OrElse runner Is Nothing) Then
                Return False
            End If

            SyncLock _syncRoot
                Dim current As DRAVOLIOMotionTimelineRunner = Nothing
                If (Not _activeRunnersByRecord.TryGetValue([record],
                                                          current)) Then
                    Return False
                End If

                If (Not Object.ReferenceEquals(current,
                                               runner)) Then
                    Return False
                End If

                _activeRunnersByRecord.Remove([record])
                ' Returns False after shutdown even though an entry was removed, so completion
                ' does not run; the map normally is already empty then.
                Return Not _shutdown
            End SyncLock
        End Function

        ''' <summary>
        ''' Read under the lock so the flag is seen consistently with Shutdown's write.
        ''' </summary>
        Private ReadOnly Property IsShutdown() As Boolean
            Get
                SyncLock _syncRoot
                    Return _shutdown
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Falls back to a freshly built default presentation when any link in the chain is
        ''' missing, so callers never get Nothing.
        ''' </summary>
        Private Shared Function GetPresentation(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As DRAVOLIOFloatPresentation
            If ([record] Is Nothing OrElse
                [record].ResolvedRequest Is Nothing OrElse
                [record].ResolvedRequest.Presentation Is Nothing) Then
                Return New DRAVOLIOFloatPresentation()
            End If

            Return [record].ResolvedRequest.Presentation
        End Function

        ''' <summary>
        ''' Every plan runs from 0 to 1, so frame values are progress fractions that
        ''' ApplyTransitionVisual turns into visual values.
        ''' </summary>
        Private Shared Function CreateMotionPlan(ByVal tokenId As DRAVOLIOMotionTokenId,
                                                 ByVal durationMs As Integer,
                                                 ByVal easing As DRAVOLIOFloatEasing) As DRAVOLIOMotionTransitionPlan
            Return DRAVOLIOMotionSystem.CreateTransitionPlan(tokenId,
                                                        0.0F,
                                                        1.0F,
                                                        durationMs,
                                                        ResolveMotionEasing(easing))
        End Function

        ''' <summary>
        ''' Maps float easing values one-to-one onto motion easing values.
        ''' </summary>
        Private Shared Function ResolveMotionEasing(ByVal easing As DRAVOLIOFloatEasing) As DRAVOLIOMotionEasing
            Select Case easing
                Case DRAVOLIOFloatEasing.Linear
                    Return DRAVOLIOMotionEasing.Linear

                Case DRAVOLIOFloatEasing.Emphasized
                    Return DRAVOLIOMotionEasing.Emphasized

                Case DRAVOLIOFloatEasing.Decelerate
                    Return DRAVOLIOMotionEasing.Decelerate

                Case DRAVOLIOFloatEasing.Accelerate
                    Return DRAVOLIOMotionEasing.Accelerate

                ' Standard and any value not listed map to Standard.
                Case Else
                    Return DRAVOLIOMotionEasing.Standard
            End Select
        End Function

        ''' <summary>
        ''' None skips the animation whatever the duration, and a duration of 0 or less skips it for
        ''' any kind.
        ''' </summary>
        Private Shared Function ShouldCompleteImmediately(ByVal transition As DRAVOLIOFloatTransitionKind,
                                                         ByVal durationMs As Integer) As Boolean
            If (transition = DRAVOLIOFloatTransitionKind.None) Then
                Return True
            End If

            Return durationMs <= 0
        End Function

        ''' <summary>
        ''' Turns one progress value into the record's transient visual. Presence is progress when
        ''' opening and 1 - progress when closing. For example, opening with Fade, Scale and
        ''' SlideFromBottom on a drop-down menu with a 40 px anchor at progress 0.5 gives opacity
        ''' 0.5, scale 0.965 + 0.035 * 0.5 = 0.9825, and Y offset 8.8 * 0.5 = 4.4.
        ''' </summary>
        Private Shared Sub ApplyTransitionVisual(ByVal [record] As DRAVOLIOFloatLifecycleRecord,
                                                 ByVal transition As DRAVOLIOFloatTransitionKind,
                                                 ByVal progress As Single,
                                                 ByVal isOpening As Boolean)
            If ([record] Is Nothing) Then
                Return
            End If

            ' Clamping keeps frame values outside the 0-1 range from giving opacity above 1 or
            ' scale past the target.
            Dim clampedProgress As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            ' Closing at progress 0.25 gives presence 0.75.
            Dim presencePercent As Single = If(isOpening,
                                               clampedProgress,
                                               1.0F - clampedProgress)

            ' Without the Fade flag opacity stays 1 for the whole run.
            Dim opacityPercent As Single = 1.0F
            If (HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.Fade)) Then
                opacityPercent = presencePercent
            End If

            ' Without the Scale flag scale stays 1; with it, scale grows linearly from the start
            ' scale at presence 0 to 1 at full presence.
            Dim scalePercent As Single = 1.0F
            If (HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.Scale)) Then
                Dim startScale As Single = ResolveStartScale([record])
                scalePercent = startScale + (1.0F - startScale) * presencePercent
            End If

            Dim slideOffsetXPx As Single = 0.0F
            Dim slideOffsetYPx As Single = 0.0F
            ' The slide factor is the inverse of presence: the offset is largest when the float is
            ' least present and 0 at full presence.
            Dim slideDistancePx As Single = ResolveSlideDistancePx([record]) * (If(isOpening,
                                                                                   1.0F - clampedProgress,
                                                                                   clampedProgress))

            ' Flags combine; if both horizontal slide flags are set the later check,
            ' SlideFromRight, wins, and the same holds for SlideFromBottom over SlideFromTop.
            If (HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromLeft)) Then
                slideOffsetXPx = -slideDistancePx
            End If

            If (HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromRight)) Then
                slideOffsetXPx = slideDistancePx
            End If

            If (HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromTop)) Then
                slideOffsetYPx = -slideDistancePx
            End If

            If (HasTransitionFlag(transition, DRAVOLIOFloatTransitionKind.SlideFromBottom)) Then
                slideOffsetYPx = slideDistancePx
            End If

            Dim transitionOrigin As SKPoint = ResolveTransitionOriginPx([record])
            ' At the end of an open every value returns to rest, so this is False; a close ending
            ' at opacity 0 or a reduced scale stays active. The small tolerances absorb float
            ' rounding.
            Dim isActive As Boolean = clampedProgress < 1.0F OrElse
                                            opacityPercent < 0.999F OrElse
                                            Math.Abs(scalePercent - 1.0F) > 0.0001F OrElse
                                            Math.Abs(slideOffsetXPx) > 0.01F OrElse
                                            Math.Abs(slideOffsetYPx) > 0.01F

            ' The origin may be NaN when neither bounds nor anchor has area.
            [record].SetTransitionVisual(opacityPercent,
                                         scalePercent,
                                         slideOffsetXPx,
                                         slideOffsetYPx,
                                         isActive,
                                         transitionOrigin.X,
                                         transitionOrigin.Y)
        End Sub

        ''' <summary>
        ''' Menu-like floats start at 0.965, tooltips, toasts and progress at 0.985, and every other
        ''' key, including an empty one, at 0.98.
        ''' </summary>
        Private Shared Function ResolveStartScale(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As Single
            Select Case ResolveFloatKey([record])
                Case "DRAVOLIO.DropDownMenu", "DRAVOLIO.MenuBar.DropDownMenu", "DRAVOLIO.ContextMenu", "DRAVOLIO.FileExplorer.ViewModeMenu", "DRAVOLIO.DropDownList"
                    Return 0.965F

                Case "DRAVOLIO.Tooltip", "DRAVOLIO.Toast", "DRAVOLIO.Progress"
                    Return 0.985F

                Case Else
                    Return 0.98F
            End Select
        End Function

        ''' <summary>
        ''' Drop-down floats scale the slide with anchor height, kept between 6 and 12 px: a 40 px
        ''' anchor gives 8.8, a 20 px anchor gives 6, and a 100 px anchor gives 12.
        ''' </summary>
        Private Shared Function ResolveSlideDistancePx(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As Single
            Dim floatKey As String = ResolveFloatKey([record])
            Dim anchorRectPx As SKRect = ResolveAnchorRectPx([record])

            Select Case floatKey
                ' Without a usable anchor these drop-down floats use 8 px.
                Case "DRAVOLIO.DropDownMenu", "DRAVOLIO.MenuBar.DropDownMenu", "DRAVOLIO.FileExplorer.ViewModeMenu", "DRAVOLIO.DropDownList"
                    If (HasArea(anchorRectPx)) Then
                        Return Math.Max(6.0F,
                                        Math.Min(12.0F, anchorRectPx.Height * 0.22F))
                    End If

                    Return 8.0F

                Case "DRAVOLIO.Toast"
                    Return 10.0F

                Case Else
                    Return 12.0F
            End Select
        End Function

        ''' <summary>
        ''' An explicit origin kind is used as given; Auto is first resolved from the float key or
        ''' placement. If the chosen rectangle has no area, or the kind has no case below, the point
        ''' falls back to bounds center, then anchor center.
        ''' </summary>
        Private Shared Function ResolveTransitionOriginPx(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As SKPoint
            Dim presentation As DRAVOLIOFloatPresentation = GetPresentation([record])
            Dim originKind As DRAVOLIOFloatTransitionOriginKind = presentation.TransitionOrigin
            ' Auto is replaced here so the Select below only sees concrete kinds.
            If (originKind = DRAVOLIOFloatTransitionOriginKind.[Auto]) Then
                originKind = ResolveAutoOriginKind([record], presentation)
            End If

            Dim boundsRectPx As SKRect = ResolveBoundsRectPx([record])
            Dim anchorRectPx As SKRect = ResolveAnchorRectPx([record])

            ' For example, AnchorBottomLeft with anchor (10, 20, 110, 50) gives (10, 50), and
            ' BoundsTopCenter with bounds (100, 200, 300, 400) gives (200, 200).
            Select Case originKind
                Case DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                    If (HasArea(anchorRectPx)) Then
                        Return New SKPoint(anchorRectPx.Left,
                                           anchorRectPx.Top)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter
                    If (HasArea(anchorRectPx)) Then
                        Return New SKPoint(anchorRectPx.Left + anchorRectPx.Width * 0.5F,
                                           anchorRectPx.Top)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft
                    If (HasArea(anchorRectPx)) Then
                        Return New SKPoint(anchorRectPx.Left,
                                           anchorRectPx.Bottom)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.AnchorBottomCenter
                    If (HasArea(anchorRectPx)) Then
                        Return New SKPoint(anchorRectPx.Left + anchorRectPx.Width * 0.5F,
                                           anchorRectPx.Bottom)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.BoundsTopLeft
                    If (HasArea(boundsRectPx)) Then
                        Return New SKPoint(boundsRectPx.Left,
                                           boundsRectPx.Top)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter
                    If (HasArea(boundsRectPx)) Then
                        Return New SKPoint(boundsRectPx.Left + boundsRectPx.Width * 0.5F,
                                           boundsRectPx.Top)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.BoundsBottomLeft
                    If (HasArea(boundsRectPx)) Then
                        Return New SKPoint(boundsRectPx.Left,
                                           boundsRectPx.Bottom)
                    End If

                Case DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter
                    If (HasArea(boundsRectPx)) Then
                        Return New SKPoint(boundsRectPx.Left + boundsRectPx.Width * 0.5F,
                                           boundsRectPx.Bottom)
                    End If
            End Select

            ' Reached for BoundsCenter, for any kind without a case, and when the chosen rectangle
            ' has no area.
            If (HasArea(boundsRectPx)) Then
                Return New SKPoint(boundsRectPx.Left + boundsRectPx.Width * 0.5F,
                                   boundsRectPx.Top + boundsRectPx.Height * 0.5F)
            End If

            If (HasArea(anchorRectPx)) Then
                Return New SKPoint(anchorRectPx.Left + anchorRectPx.Width * 0.5F,
                                   anchorRectPx.Top + anchorRectPx.Height * 0.5F)
            End If

            ' NaN marks that no origin could be found.
            Return New SKPoint(Single.NaN, Single.NaN)
        End Function

        ''' <summary>
        ''' Chooses an origin from the float key first and from the presentation's placement second.
        ''' </summary>
        Private Shared Function ResolveAutoOriginKind(ByVal [record] As DRAVOLIOFloatLifecycleRecord,
                                                      ByVal presentation As DRAVOLIOFloatPresentation) As DRAVOLIOFloatTransitionOriginKind
            Select Case ResolveFloatKey([record])
                Case "DRAVOLIO.DropDownMenu", "DRAVOLIO.MenuBar.DropDownMenu", "DRAVOLIO.FileExplorer.ViewModeMenu"
                    Return DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft

                Case "DRAVOLIO.ContextMenu"
                    Return DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft

                Case "DRAVOLIO.DropDownList"
                    Return DRAVOLIOFloatTransitionOriginKind.BoundsTopCenter

                Case "DRAVOLIO.Toast"
                    Return DRAVOLIOFloatTransitionOriginKind.BoundsBottomCenter

                Case "DRAVOLIO.Tooltip"
                    Return DRAVOLIOFloatTransitionOriginKind.AnchorTopCenter

                ' AnchorBelow opens from the anchor's bottom-left; AnchorAbove, AnchorLeft and
                ' AnchorRight use its top-left.
                Case Else
                    If (presentation IsNot Nothing) Then
                        Select Case presentation.Placement
                            Case DRAVOLIOFloatPlacement.AnchorBelow
                                Return DRAVOLIOFloatTransitionOriginKind.AnchorBottomLeft

                            Case DRAVOLIOFloatPlacement.AnchorAbove,
                                 DRAVOLIOFloatPlacement.AnchorLeft,
                                 DRAVOLIOFloatPlacement.AnchorRight
                                Return DRAVOLIOFloatTransitionOriginKind.AnchorTopLeft
                        End Select
                    End If

                    ' BoundsCenter has no case in ResolveTransitionOriginPx, so it resolves
                    ' through the bounds-center fallback there.
                    Return DRAVOLIOFloatTransitionOriginKind.BoundsCenter
            End Select
        End Function

        ''' <summary>
        ''' Returns a trimmed key, or an empty string that matches none of the named cases in the
        ''' callers.
        ''' </summary>
        Private Shared Function ResolveFloatKey(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As String
            If ([record] Is Nothing OrElse [record].ResolvedRequest Is Nothing) Then
                Return String.Empty
            End If

            ' The descriptor key takes priority over the request's FloatKey; a blank descriptor
            ' key falls through to the request.
            If (Not [record].ResolvedRequest.Descriptor Is Nothing AndAlso
                Not String.IsNullOrWhiteSpace([record].ResolvedRequest.Descriptor.Key)) Then
                Return [record].ResolvedRequest.Descriptor.Key.Trim()
            End If

            If (Not [record].ResolvedRequest.Request Is Nothing AndAlso
                Not String.IsNullOrWhiteSpace([record].ResolvedRequest.Request.FloatKey)) Then
                Return [record].ResolvedRequest.Request.FloatKey.Trim()
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns the request's anchor normalized, or an empty rectangle when the request chain is
        ''' missing.
        ''' </summary>
        Private Shared Function ResolveAnchorRectPx(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As SKRect
            If ([record] Is Nothing OrElse
                [record].ResolvedRequest Is Nothing OrElse
                [record].ResolvedRequest.Request Is Nothing) Then
                Return SKRect.Empty
            End If

            Return NormalizeRect([record].ResolvedRequest.Request.AnchorRectPx)
        End Function

        ''' <summary>
        ''' Prefers the initial bounds, then the available bounds, and returns empty when neither
        ''' has usable area.
        ''' </summary>
        Private Shared Function ResolveBoundsRectPx(ByVal [record] As DRAVOLIOFloatLifecycleRecord) As SKRect
            If ([record] Is Nothing OrElse
                [record].ResolvedRequest Is Nothing OrElse
                [record].ResolvedRequest.Request Is Nothing) Then
                Return SKRect.Empty
            End If

            ' Normalizing first means reversed edges still count as area.
            Dim boundsRectPx As SKRect = NormalizeRect([record].ResolvedRequest.Request.InitialBoundsPx)
            If (HasArea(boundsRectPx)) Then
                Return boundsRectPx
            End If

            ' Only used when the initial bounds have no usable area.
            Dim availableBoundsPx As SKRect = NormalizeRect([record].ResolvedRequest.Request.AvailableBoundsPx)
            If (HasArea(availableBoundsPx)) Then
                Return availableBoundsPx
            End If

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Swaps reversed edges so Left ≤ Right and Top ≤ Bottom; for example (50, 40, 10, 20)
        ''' becomes (10, 20, 50, 40), so width and height are never negative.
        ''' </summary>
        Private Shared Function NormalizeRect(ByVal rect As SKRect) As SKRect
            Dim leftValue As Single = Math.Min(rect.Left, rect.Right)
            Dim rightValue As Single = Math.Max(rect.Left, rect.Right)
            Dim topValue As Single = Math.Min(rect.Top, rect.Bottom)
            Dim bottomValue As Single = Math.Max(rect.Top, rect.Bottom)

            Return New SKRect(leftValue,
                              topValue,
                              rightValue,
                              bottomValue)
        End Function

        ''' <summary>
        ''' Requires more than half a pixel in both directions; a 0.4 px wide rectangle counts as
        ''' having no area.
        ''' </summary>
        Private Shared Function HasArea(ByVal rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso
                   rect.Width > 0.5F AndAlso
                   rect.Height > 0.5F
        End Function

        ''' <summary>
        ''' True only when every bit of flag is set in value, so a combined kind such as Fade plus
        ''' Scale matches each flag on its own.
        ''' </summary>
        Private Shared Function HasTransitionFlag(ByVal value As DRAVOLIOFloatTransitionKind,
                                                  ByVal flag As DRAVOLIOFloatTransitionKind) As Boolean
            Return (value And flag) = flag
        End Function

        ''' <summary>
        ''' Tolerates a null callback and runs it synchronously on the calling thread, which for
        ''' runner completions is whatever thread invokes that callback.
        ''' </summary>
        Private Shared Sub Complete(ByVal onCompleted As Action)
            If (onCompleted Is Nothing) Then
                Return
            End If

            onCompleted()
        End Sub
        #End Region

    End Class

End Namespace
