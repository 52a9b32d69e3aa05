' Coalesces frame requests for an SKGLControl so that at most one surface invalidation is
' outstanding at a time. A request takes one of two paths: the posted path queues a turn on the
' control's UI thread with BeginInvoke and invalidates there, while the immediate path invalidates
' at once when the caller is already on that thread and otherwise falls back to the posted path.
' Three flags guarded by _gate track a queued dispatcher turn, an invalidation waiting for its
' paint, and a paint in progress. The paint handler must call NotifyPaintStarted and
' NotifyPaintCompleted around each paint, so that requests made during a paint are deferred and
' re-posted afterward. Each completed paint also advances the motion frame consumers using the
' clock this scheduler owns.
Imports System.Threading

Namespace Host

    ''' <summary>
    ''' Host render scheduler: posts dispatcher invalidation to <see cref="SkiaSharp.Views.Desktop.SKGLControl"/>.
    ''' One invalidation per accepted request; duplicate posts coalesce until the UI thread consumes one turn.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaFrameScheduler
        Implements IDisposable

        ''' <summary>
        ''' The control is supplied by the caller and is never disposed here.
        ''' </summary>
        Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl
        ''' <summary>
        ''' This clock is created with the scheduler, is passed to the motion system after every
        ''' completed paint, and is disposed in Dispose.
        ''' </summary>
        Private ReadOnly _motionFrameClock As Privarex.UI.Motion.DRAVOLIOMotionFrameClock
        ''' <summary>
        ''' Guards only the four state flags. BeginInvoke and Invalidate are always called after the
        ''' lock is released, and each decision is carried out through a local such as shouldPost.
        ''' </summary>
        Private ReadOnly _gate As New Object()
        ''' <summary>
        ''' Set when a posted request is accepted and cleared when the queued turn runs or when
        ''' posting fails, so a burst of posted requests produces a single BeginInvoke.
        ''' </summary>
        Private _dispatcherPostPending As Boolean
        ''' <summary>
        ''' Set just before Invalidate and cleared only by NotifyPaintCompleted, a failure path or
        ''' Dispose. Until then, every new request is absorbed because the pending paint will draw
        ''' the latest state.
        ''' </summary>
        Private _surfaceInvalidatePending As Boolean
        Private _paintInProgress As Boolean
        ''' <summary>
        ''' Records that a frame was requested while a paint was running, so NotifyPaintCompleted
        ''' posts one more frame.
        ''' </summary>
        Private _frameRequestedDuringPaint As Boolean
        ''' <summary>
        ''' Read without taking _gate, and checked first by most entry points.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(sk As SkiaSharp.Views.Desktop.SKGLControl)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _sk = sk
            _motionFrameClock = New Privarex.UI.Motion.DRAVOLIOMotionFrameClock("DRAVOLIOSkiaFrameScheduler.HostClock")
        End Sub

        Friend ReadOnly Property MotionFrameClock As Privarex.UI.Motion.DRAVOLIOMotionFrameClock
            Get
                Return _motionFrameClock
            End Get
        End Property

        ''' <summary>
        ''' Both paths re-check disposal and handle state, because the paths can also be reached
        ''' from other callers.
        ''' </summary>
        Friend Sub RequestFrame(isImmediateInteraction As Boolean)
            If _disposed Then Return
            If Not CanPostToDispatcher() Then Return
            If isImmediateInteraction Then
                RequestImmediateFrame()
            Else
                RequestPostedFrame()
            End If
        End Sub

        ''' <summary>
        ''' The checks run in a fixed order. A running paint defers the request, a pending
        ''' invalidation absorbs it, and a queued turn absorbs it. Only when none of these applies
        ''' is the post flag set inside the lock, with the post sent after the lock is released.
        ''' </summary>
        Private Sub RequestPostedFrame()
            If _disposed Then Return
            If Not CanPostToDispatcher() Then Return

            Dim shouldPost As Boolean = False
            SyncLock _gate
                If _paintInProgress Then
                    _frameRequestedDuringPaint = True
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedDuringPaint()
                    Return
                End If

                If _surfaceInvalidatePending Then
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedSurfacePending()
                    Return
                End If

                If _dispatcherPostPending Then
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordCoalescedInvalidateRequest()
                    Return
                End If

                _dispatcherPostPending = True
                shouldPost = True
            End SyncLock

            If shouldPost Then PostDispatcherInvalidate()
        End Sub

        ''' <summary>
        ''' This path does not look at _dispatcherPostPending, so it can invalidate while a posted
        ''' turn is still queued. That queued turn then finds _surfaceInvalidatePending set and does
        ''' nothing.
        ''' </summary>
        Private Sub RequestImmediateFrame()
            If Not CanUseSurfaceOnUiThread() Then
                RequestPostedFrame()
                Return
            End If

            Dim shouldInvalidate As Boolean = False
            SyncLock _gate
                If _paintInProgress Then
                    _frameRequestedDuringPaint = True
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedDuringPaint()
                    Return
                End If

                If _surfaceInvalidatePending Then
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedSurfacePending()
                    Return
                End If

                _surfaceInvalidatePending = True
                shouldInvalidate = True
            End SyncLock

            If shouldInvalidate Then
                Try
                    InvalidateSurfaceNow()
                Catch ex As Exception
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "DRAVOLIOSkiaFrameScheduler.ImmediateInvalidate",
                        Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                    ' Clears the flag so that a failed invalidation does not absorb every later
                    ' request.
                    ClearSurfaceInvalidatePending()
                End Try
                Return
            End If
        End Sub

        Private Sub PostDispatcherInvalidate()
            If _disposed Then Return

            ' Clears the flag that the caller set under the lock; otherwise no later posted
            ' request could ever get through.
            If Not CanPostToDispatcher() Then
                ClearDispatcherPostPending()
                Return
            End If

            Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerDispatcherPost()

            Try
                ' BeginInvoke returns at once, and the turn runs later on the control's thread
                ' through the message loop.
                _sk.BeginInvoke(New MethodInvoker(AddressOf OnDispatcherInvalidateTurnBoundary))
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaFrameScheduler.PostDispatcherInvalidate",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                ' A failed post leaves nothing queued, so both flags are reset so that the next
                ' request can retry.
                ClearDispatcherPostPending()
                ClearSurfaceInvalidatePending()
            End Try
        End Sub

        ''' <summary>
        ''' Runs as the queued dispatcher callback. It catches everything so that no exception
        ''' leaves the callback, and it resets both flags on failure.
        ''' </summary>
        Private Sub OnDispatcherInvalidateTurnBoundary()
            Try
                OnDispatcherInvalidateTurn()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaFrameScheduler.DispatcherInvalidateTurn",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                ClearDispatcherPostPending()
                ClearSurfaceInvalidatePending()
            End Try
        End Sub

        ''' <summary>
        ''' The queued turn repeats the immediate path's checks because state may have changed since
        ''' posting, for example if a paint started in the meantime.
        ''' </summary>
        Private Sub OnDispatcherInvalidateTurn()
            If _disposed Then Return
            If Not CanUseSurfaceOnUiThread() Then
                ClearDispatcherPostPending()
                ClearSurfaceInvalidatePending()
                Return
            End If

            Dim shouldInvalidate As Boolean = False
            SyncLock _gate
                ' Cleared first, so that requests made from now on can queue a new turn even if
                ' this turn only coalesces.
                _dispatcherPostPending = False

                If _paintInProgress Then
                    _frameRequestedDuringPaint = True
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedDuringPaint()
                    Return
                End If

                If _surfaceInvalidatePending Then
                    Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerCoalescedSurfacePending()
                    Return
                End If

                _surfaceInvalidatePending = True
                shouldInvalidate = True
            End SyncLock

            If shouldInvalidate Then
                Try
                    InvalidateSurfaceNow()
                Catch ex As Exception
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "DRAVOLIOSkiaFrameScheduler.DispatcherInvalidate",
                        Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                    ClearSurfaceInvalidatePending()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Invalidate only marks the control for repainting. The paint happens later, and the host
        ''' reports it through NotifyPaintStarted and NotifyPaintCompleted, which clears
        ''' _surfaceInvalidatePending.
        ''' </summary>
        Private Sub InvalidateSurfaceNow()
            If _disposed Then Return
            If Not CanUseSurfaceOnUiThread() Then
                ClearSurfaceInvalidatePending()
                Return
            End If

            Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSurfaceInvalidate()
            _sk.Invalidate()
        End Sub

        Friend Sub NotifyPaintStarted()
            If _disposed Then Return
            SyncLock _gate
                _paintInProgress = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Example: a posted request arrives during a paint and sets _frameRequestedDuringPaint. At
        ''' completion the flags are cleared and, if no turn is queued, one is posted, so the next
        ''' frame follows this one. The motion consumers are advanced after the lock is released, on
        ''' every completed paint, whether or not a new frame was posted.
        ''' </summary>
        Friend Sub NotifyPaintCompleted()
            If _disposed Then Return
            Dim shouldPost As Boolean = False
            SyncLock _gate
                _paintInProgress = False
                _surfaceInvalidatePending = False
                Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSchedulerPaintCompleted()

                If _frameRequestedDuringPaint Then
                    _frameRequestedDuringPaint = False
                    If Not _dispatcherPostPending Then
                        _dispatcherPostPending = True
                        shouldPost = True
                    End If
                End If
            End SyncLock

            If shouldPost Then PostDispatcherInvalidate()
            Privarex.UI.Motion.DRAVOLIOMotionSystem.AdvanceScheduledFrameConsumers(_motionFrameClock)
        End Sub

        Private Sub ClearDispatcherPostPending()
            SyncLock _gate
                _dispatcherPostPending = False
            End SyncLock
        End Sub

        Private Sub ClearSurfaceInvalidatePending()
            SyncLock _gate
                _surfaceInvalidatePending = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' BeginInvoke needs a live handle. The checks are wrapped in Try because reading a
        ''' control's state while it is being torn down can throw, and any failure counts as
        ''' unavailable.
        ''' </summary>
        Private Function CanPostToDispatcher() As Boolean
            Try
                If _sk Is Nothing Then Return False
                If _sk.IsDisposed Then Return False
                If _sk.Disposing Then Return False
                If Not _sk.IsHandleCreated Then Return False
                Return True
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaFrameScheduler.CanPostToDispatcher",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' InvokeRequired is true when the caller is not on the control's thread, which is the case
        ''' where direct invalidation is refused.
        ''' </summary>
        Private Function CanUseSurfaceOnUiThread() As Boolean
            Try
                If Not CanPostToDispatcher() Then Return False
                If _sk.InvokeRequired Then Return False
                Return True
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaFrameScheduler.CanUseSurfaceOnUiThread",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before the flags are cleared, so callers that check _disposed return early from
            ' this point on.
            _disposed = True

            SyncLock _gate
                _dispatcherPostPending = False
                _surfaceInvalidatePending = False
                _paintInProgress = False
                _frameRequestedDuringPaint = False
            End SyncLock

            If _motionFrameClock IsNot Nothing Then _motionFrameClock.Dispose()
        End Sub
    End Class

End Namespace
