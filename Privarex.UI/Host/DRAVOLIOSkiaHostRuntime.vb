' Runs the host side of an SKGLControl. It owns a frame scheduler, a repeating timer that requests
' non-immediate frames, and the handling of resizes. On each resize it raises a pulse flag,
' rebuilds through the caller's action if the client size changed, and paints synchronously with
' Invalidate and Update. It then queues one commit on the control's thread, which rebuilds again,
' lowers the pulse unless a newer resize arrived, and calls the external invalidate action;
' further resizes during a commit cause another commit to be queued. Paint start and completion
' are forwarded to the scheduler. The resize fields are not locked, so these members expect to run
' on the control's thread.
Imports System.Windows.Forms
Imports Privarex.UI.Timing

Namespace Host

    ''' <summary>
    ''' Internal owner for host runtime responsibilities behind <see cref="Privarex.UI.DRAVOLIOSkiaHost"/>.
    ''' Owns frame pacing, invalidation, and resize orchestration for the SKGLControl.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostRuntime
        Implements IDisposable

        Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl
        Private ReadOnly _frameScheduler As DRAVOLIOSkiaFrameScheduler
        ''' <summary>
        ''' Rebuild action supplied by the caller. It is invoked only when the client size differs
        ''' from the last rebuilt size, or when a rebuild is forced.
        ''' </summary>
        Private ReadOnly _rebuildAction As Action
        ''' <summary>
        ''' Invoked once at the end of each resize commit. If it throws, the method falls back to a
        ''' scheduled non-immediate frame.
        ''' </summary>
        Private ReadOnly _requestInvalidateExternal As Action
        ''' <summary>
        ''' Optional action, invoked once when a resize burst begins, meaning when the pulse was not
        ''' already raised.
        ''' </summary>
        Private ReadOnly _onResizeBegin As Action
        ''' <summary>
        ''' Raised by the first OnResize of a burst and lowered only by a commit that saw no newer
        ''' resize, or by a failure path. It is exposed through ResizePulse.
        ''' </summary>
        Private _resizePulse As Boolean
        ''' <summary>
        ''' Incremented on every OnResize. A commit compares the value it captured with the current
        ''' value to detect a resize that happened while the commit was running.
        ''' </summary>
        Private _resizePulseToken As Integer
        ''' <summary>
        ''' Ensures that at most one commit is queued at a time. It is cleared when the commit
        ''' starts running, not when it finishes.
        ''' </summary>
        Private _resizeCommitScheduled As Boolean
        ''' <summary>
        ''' Set by OnResize and cleared at the start of a commit. If it is set again during the
        ''' commit, one more commit is scheduled.
        ''' </summary>
        Private _resizeDirty As Boolean
        Private ReadOnly _visualPulseTimer As New Timer()
        Private _visualPulseEnabled As Boolean
        Private _disposed As Boolean
        ''' <summary>
        ''' These start at -1, so the first call to RebuildIfNeeded with a positive size always
        ''' rebuilds.
        ''' </summary>
        Private _lastClientW As Integer = -1
        Private _lastClientH As Integer = -1

        Friend Sub New(sk As SkiaSharp.Views.Desktop.SKGLControl,
                       rebuildAction As Action,
                       requestInvalidateExternal As Action,
                       Optional onResizeBegin As Action = Nothing)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If rebuildAction Is Nothing Then Throw New ArgumentNullException(NameOf(rebuildAction))
            If requestInvalidateExternal Is Nothing Then Throw New ArgumentNullException(NameOf(requestInvalidateExternal))
            _sk = sk
            _frameScheduler = New DRAVOLIOSkiaFrameScheduler(_sk)
            _rebuildAction = rebuildAction
            _requestInvalidateExternal = requestInvalidateExternal
            _onResizeBegin = onResizeBegin

            ' The starting value of 250 ms is passed through the visual clock's normalizer before
            ' it is used as the tick interval.
            _visualPulseTimer.Interval = DRAVOLIOVisualClock.NormalizeVisualPulseIntervalMs(250)
            AddHandler _visualPulseTimer.Tick, AddressOf OnVisualPulseTick
        End Sub

        ''' <summary>
        ''' Does nothing if the control has no live handle or the pulse is already on, so repeated
        ''' calls start the timer only once.
        ''' </summary>
        Friend Sub StartVisualPulse()
            If _disposed Then Return
            If Not CanInvokeOnSurface() Then Return
            If _visualPulseEnabled Then Return
            _visualPulseEnabled = True
            _visualPulseTimer.Start()
        End Sub

        Friend Sub StopVisualPulse()
            _visualPulseEnabled = False
            Try
                _visualPulseTimer.Stop()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Each tick requests a non-immediate frame, which the scheduler coalesces with any other
        ''' pending work. A tick that arrives after the pulse was turned off stops the timer.
        ''' </summary>
        Private Sub OnVisualPulseTick(sender As Object, e As EventArgs)
            If _disposed Then Return
            If Not _visualPulseEnabled Then
                StopVisualPulse()
                Return
            End If
            If Not CanInvokeOnSurface() Then Return
            RequestInvalidate(False)
        End Sub

        Friend ReadOnly Property MotionFrameClock As Privarex.UI.Motion.DRAVOLIOMotionFrameClock
            Get
                Dim scheduler = _frameScheduler
                If scheduler Is Nothing Then Return Nothing
                Return scheduler.MotionFrameClock
            End Get
        End Property

        Friend ReadOnly Property ResizePulse As Boolean
            Get
                Return _resizePulse
            End Get
        End Property

        ''' <summary>
        ''' Unlike RequestInvalidate, this records the diagnostic only after the availability check
        ''' passes.
        ''' </summary>
        Friend Sub InvalidateNow()
            If Not CanInvokeOnSurface() Then Return
            Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordInvalidateRequest(True)
            _frameScheduler.RequestFrame(True)
        End Sub

        Friend Sub RequestInvalidate(isImmediateInteraction As Boolean)
            Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordInvalidateRequest(isImmediateInteraction)
            If Not CanInvokeOnSurface() Then Return
            _frameScheduler.RequestFrame(isImmediateInteraction)
        End Sub

        Friend Sub NotifyPaintStarted()
            Dim scheduler = _frameScheduler
            If scheduler Is Nothing Then Return
            scheduler.NotifyPaintStarted()
        End Sub

        Friend Sub NotifyPaintCompleted()
            Dim scheduler = _frameScheduler
            If scheduler Is Nothing Then Return
            scheduler.NotifyPaintCompleted()
        End Sub

        ''' <summary>
        ''' Skips the rebuild when the size is zero or negative. The last size is stored only after
        ''' the action returns, so a rebuild that throws is retried on the next call. Example: after
        ''' a rebuild at 800x600, another call at 800x600 with force False does nothing, while a
        ''' call at 801x600 rebuilds and stores 801x600.
        ''' </summary>
        Friend Sub RebuildIfNeeded(force As Boolean)
            If _sk Is Nothing OrElse _sk.IsDisposed Then Return
            Dim w = _sk.ClientSize.Width
            Dim h = _sk.ClientSize.Height
            If w <= 0 OrElse h <= 0 Then Return
            If Not force AndAlso w = _lastClientW AndAlso h = _lastClientH Then Return
            _rebuildAction.Invoke()
            _lastClientW = w
            _lastClientH = h
        End Sub

        ''' <summary>
        ''' The order of steps matters. The state is marked first so that ResizePulse reads true
        ''' during the rebuild. The rebuild and synchronous paint then show the new size at once,
        ''' and the commit is queued last to settle the burst.
        ''' </summary>
        Friend Sub OnResize()
            If _sk Is Nothing OrElse _sk.IsDisposed Then Return

            Dim resizeAlreadyActive = _resizePulse
            _resizePulse = True
            _resizePulseToken += 1
            _resizeDirty = True

            If Not resizeAlreadyActive Then
                _onResizeBegin?.Invoke()
            End If

            Try
                RebuildIfNeeded(False)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.Resize.Rebuild",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            PresentResizeFrameNow()
            ScheduleResizeCommit()
        End Sub

        ''' <summary>
        ''' Invalidate followed by Update makes the control paint synchronously during the resize,
        ''' instead of waiting for the scheduler. This bypasses the scheduler's pending flags,
        ''' although the paint handler still reports to it. If this step throws, the method falls
        ''' back to an immediate scheduled request.
        ''' </summary>
        Private Sub PresentResizeFrameNow()
            If _disposed OrElse Not CanUseSurfaceOnUiThread() Then Return

            Try
                Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordInvalidateRequest(True)
                Privarex.UI.Diagnostics.DRAVOLIOFrameDiagnostics.RecordSurfaceInvalidate()
                _sk.Invalidate()
                _sk.Update()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.Resize.PresentFrame",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                RequestInvalidate(True)
            End Try
        End Sub

        ''' <summary>
        ''' If the control cannot be posted to, the pulse and scheduled flags are cleared so that
        ''' ResizePulse does not stay raised with no commit coming.
        ''' </summary>
        Private Sub ScheduleResizeCommit()
            If _disposed Then Return

            If Not CanInvokeOnSurface() Then
                _resizePulse = False
                _resizeCommitScheduled = False
                Return
            End If

            If _resizeCommitScheduled Then Return
            _resizeCommitScheduled = True

            Try
                _sk.BeginInvoke(New MethodInvoker(Sub() CommitPendingResizeBoundary("DRAVOLIOSkiaHostRuntime.ScheduleResizeCommit.Dispatcher")))
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.ScheduleResizeCommit.BeginInvoke",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                ' A failed post means no commit will run, so all resize state is reset and a
                ' regular frame is requested to draw the current size.
                _resizeCommitScheduled = False
                _resizePulse = False
                _resizeDirty = False
                RequestInvalidate(False)
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the dispatcher turn and catches everything, so no exception leaves the callback.
        ''' On failure it lowers the pulse and allows a later resize to schedule a new commit.
        ''' </summary>
        Private Sub CommitPendingResizeBoundary(boundaryName As String)
            If Not CanUseSurfaceOnUiThread() Then
                _resizeCommitScheduled = False
                _resizePulse = False
                Return
            End If

            Try
                CommitPendingResize()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    If(boundaryName, "DRAVOLIOSkiaHostRuntime.CommitPendingResize"),
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                _resizeCommitScheduled = False
                _resizePulse = False
            End Try
        End Sub

        Private Sub CommitPendingResize()
            If _disposed Then Return

            ' Cleared before the rebuild, so that a resize raised during this commit can queue its
            ' own commit.
            _resizeCommitScheduled = False
            If Not CanUseSurfaceOnUiThread() Then
                _resizePulse = False
                Return
            End If
            ' Example: the token is captured as 5. If OnResize runs during the rebuild, the token
            ' becomes 6, so the pulse stays raised; _resizeDirty is true again, so another commit
            ' is scheduled at the end.
            Dim pulseToken = _resizePulseToken
            _resizeDirty = False

            Try
                RebuildIfNeeded(False)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.CommitPendingResize.Rebuild",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            If pulseToken = _resizePulseToken Then
                _resizePulse = False
            End If

            Try
                _requestInvalidateExternal.Invoke()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.CommitPendingResize.Invalidate",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                RequestInvalidate(False)
            End Try

            ' Only a resize that arrived after _resizeDirty was cleared above leads to another
            ' commit here.
            If _resizeDirty Then ScheduleResizeCommit()
        End Sub

        Private Function CanInvokeOnSurface() As Boolean
            Return CanPostToSurfaceDispatcher()
        End Function

        ''' <summary>
        ''' A live handle is required for BeginInvoke and for invalidating. The checks are wrapped
        ''' in Try because reading the state of a control being torn down can throw, and any failure
        ''' counts as unavailable.
        ''' </summary>
        Private Function CanPostToSurfaceDispatcher() As Boolean
            Try
                If _sk Is Nothing Then Return False
                If _sk.IsDisposed Then Return False
                If _sk.Disposing Then Return False
                If Not _sk.IsHandleCreated Then Return False
                Return True
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.CanPostToSurfaceDispatcher",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            End Try
        End Function

        Private Function CanUseSurfaceOnUiThread() As Boolean
            Try
                If Not CanPostToSurfaceDispatcher() Then Return False
                ' InvokeRequired is true when the caller is not on the control's thread. In that
                ' case the synchronous paint and the commit both decline to touch the surface.
                If _sk.InvokeRequired Then Return False
                Return True
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSkiaHostRuntime.CanUseSurfaceOnUiThread",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                ' The tick handler is unhooked before the timer is stopped and disposed. Each step
                ' has its own Try, so a failure in one step does not skip the rest. The frame
                ' scheduler is disposed last, which also disposes its motion clock; the control
                ' itself is left to its owner.
                RemoveHandler _visualPulseTimer.Tick, AddressOf OnVisualPulseTick
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
            Try
                _visualPulseTimer.Stop()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
            Try
                _visualPulseTimer.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _frameScheduler IsNot Nothing Then _frameScheduler.Dispose()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "HostRuntime.Dispose.FrameScheduler",
                    NameOf(Dispose))
            End Try
        End Sub
    End Class

End Namespace
