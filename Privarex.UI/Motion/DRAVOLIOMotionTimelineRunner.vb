' Runs one motion timeline built from a transition plan, passing each frame to a caller-supplied
' apply callback and requesting repaints through another. Start applies the current frame, then
' either completes at once or registers AdvanceFrame with a frame clock keyed by the owner. It
' completes at once when the plan does not animate or no clock exists. Each tick advances the
' timeline until a frame reports completion. Natural completion, CompleteNow, Cancel and Dispose
' all set _finished and unregister the owner, so later calls do nothing. Callback exceptions are
' swallowed, and a throwing apply callback also ends the run.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance

Namespace Motion
    Friend NotInheritable Class DRAVOLIOMotionTimelineRunner
        Implements IDisposable

        Private ReadOnly _owner As Object
        Private ReadOnly _consumerName As String
        Private ReadOnly _timeline As DRAVOLIOMotionTimeline
        Private ReadOnly _requestFrame As Action
        Private ReadOnly _applyFrame As Action(Of DRAVOLIOMotionFrame)
        Private ReadOnly _completed As Action(Of DRAVOLIOMotionFrame)
        Private ReadOnly _motionFrameClock As DRAVOLIOMotionFrameClock

        Private _started As Boolean
        Private _finished As Boolean
        Private _disposed As Boolean

        Friend Sub New(owner As Object,
                       consumerName As String,
                       plan As DRAVOLIOMotionTransitionPlan,
                       requestFrame As Action,
                       applyFrame As Action(Of DRAVOLIOMotionFrame),
                       Optional completed As Action(Of DRAVOLIOMotionFrame) = Nothing,
                       Optional motionFrameClock As DRAVOLIOMotionFrameClock = Nothing)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))
            If requestFrame Is Nothing Then Throw New ArgumentNullException(NameOf(requestFrame))
            If applyFrame Is Nothing Then Throw New ArgumentNullException(NameOf(applyFrame))

            _owner = owner
            _consumerName = If(consumerName, String.Empty)
            _timeline = DRAVOLIOMotionSystem.CreateTimeline(plan)
            _requestFrame = requestFrame
            _applyFrame = applyFrame
            _completed = completed
            ' If no clock is passed, one is resolved for the owner. A Nothing result here makes
            ' Start complete immediately.
            _motionFrameClock = If(motionFrameClock, DRAVOLIOMotionSystem.ResolveFrameClockForOwner(owner))
        End Sub

        Friend ReadOnly Property IsRunning As Boolean
            Get
                Return _started AndAlso Not _finished AndAlso Not _disposed
            End Get
        End Property

        Friend ReadOnly Property Plan As DRAVOLIOMotionTransitionPlan
            Get
                Return _timeline.Plan
            End Get
        End Property

        Friend Sub Start()
            ' Start takes effect at most once, and never after Dispose, CompleteNow or Cancel.
            If _disposed OrElse _finished OrElse _started Then Return
            _started = True
            DRAVOLIOPerformanceSystem.RecordMotionTimelineRunnerStarted()

            Dim initialFrame As DRAVOLIOMotionFrame = _timeline.CurrentFrame()
            ApplyFrameSafe(initialFrame)

            ' ApplyFrameSafe sets _finished when the apply callback throws. In that case Start
            ' stops here, with no clock registration and no completed callback.
            If _finished Then Return

            If Not _timeline.Plan.ShouldAnimate Then
                CompleteNow()
                Return
            End If

            If _motionFrameClock Is Nothing Then
                CompleteNow()
                Return
            End If

            ' The owner is the registration key, and every Unregister call in this class uses the
            ' same key.
            _motionFrameClock.Register(_owner, _consumerName, _requestFrame, AddressOf AdvanceFrame)
        End Sub

        Friend Sub CompleteNow()
            If _disposed OrElse _finished Then Return

            ' _finished is set before any callback runs, so a reentrant CompleteNow, Cancel or
            ' tick coming from those callbacks returns early.
            Dim finalFrame As DRAVOLIOMotionFrame = _timeline.Complete()
            _finished = True
            If _motionFrameClock IsNot Nothing Then
                _motionFrameClock.Unregister(_owner)
            End If

            ApplyFrameSafe(finalFrame)
            DRAVOLIOPerformanceSystem.RecordMotionTimelineRunnerCompleted()
            CompleteSafe(finalFrame)
            RequestFrameSafe()
        End Sub

        Friend Sub Cancel()
            If _disposed OrElse _finished Then Return

            ' Unlike CompleteNow, Cancel records no completion and never invokes the completed
            ' callback. It only applies the frame returned by the timeline's Cancel and requests a
            ' frame.
            Dim frame As DRAVOLIOMotionFrame = _timeline.Cancel()
            _finished = True
            If _motionFrameClock IsNot Nothing Then
                _motionFrameClock.Unregister(_owner)
            End If

            ApplyFrameSafe(frame)
            RequestFrameSafe()
        End Sub

        ''' <summary>
        ''' Returns True only while the timeline is still running and its frame was applied without
        ''' error. Every path that ends the run returns False.
        ''' </summary>
        Private Function AdvanceFrame(deltaMs As Integer) As Boolean
            If _disposed OrElse _finished Then Return False

            Dim frame As DRAVOLIOMotionFrame = _timeline.Advance(deltaMs)
            ApplyFrameSafe(frame)

            ' Reached when the apply callback threw. The run ends here without Unregister, without
            ' recording completion and without the completed callback.
            If _finished Then
                Return False
            End If

            ' The completion steps mirror CompleteNow: unregister, record, notify, then request
            ' one more frame.
            If frame.IsComplete Then
                _finished = True
                If _motionFrameClock IsNot Nothing Then
                    _motionFrameClock.Unregister(_owner)
                End If

                DRAVOLIOPerformanceSystem.RecordMotionTimelineRunnerCompleted()
                CompleteSafe(frame)
                RequestFrameSafe()
                Return False
            End If

            Return True
        End Function

        Private Sub ApplyFrameSafe(frame As DRAVOLIOMotionFrame)
            Try
                _applyFrame.Invoke(frame)
            Catch ex As Exception
                ' Visual runtime must not break animation cleanup because of a stale UI consumer.
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                ' Setting _finished makes IsRunning False and every later entry point return
                ' early.
                _finished = True
            End Try
        End Sub

        Private Sub CompleteSafe(frame As DRAVOLIOMotionFrame)
            If _completed Is Nothing Then Return

            Try
                _completed.Invoke(frame)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        Private Sub RequestFrameSafe()
            Try
                _requestFrame.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' Dispose also sets _finished, so IsRunning turns False and CompleteNow and Cancel
            ' return early. Dispose itself applies no final frame and invokes no callbacks.
            _finished = True

            If _motionFrameClock IsNot Nothing Then
                _motionFrameClock.Unregister(_owner)
            End If
        End Sub
    End Class
End Namespace
