' Drives a periodic callback on the UI thread. A System.Threading.Timer fires on a pool thread,
' and OnTimer hands the work to the injected post delegate or, when none was given, to the
' SynchronizationContext captured in the constructor. RunCallbackOnCapturedContext then runs the
' callback on that thread. The flags and the timer reference are read and written under _gate,
' while timer changes, posting and the callback itself run outside the lock. _callbackPending
' allows at most one posted callback at a time, so ticks that arrive while the UI is busy are
' dropped rather than queued. A failed or rejected handoff or a callback exception stops the
' clock; Start can restart it until Dispose, after which it stays inert.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance
Imports Privarex.UI.Timing

Namespace SkiaScroll

    ''' <summary>
    ''' Repeat clock for the scroll host.
    '''
    ''' Direction:
    ''' - Timer callback is only the real-time boundary.  It marshals back to
    '''   the UI dispatcher/control thread through an injected callback.
    ''' - Without an injected callback, the SynchronizationContext captured at
    '''   construction is used instead.
    '''
    ''' Safety:
    ''' - Exceptions from the UI callback stop the clock and are handed to
    '''   DRAVOLIOExceptionSilencer as input-boundary failures.
    ''' - A rejected post is fail-closed: the clock stops itself so a cancelled or failed
    '''   dispatcher handoff cannot leave a free-running timer spinning forever.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOScrollRepeatClock
        Implements IDisposable

        ''' <summary>
        ''' Default pulse period in milliseconds. The constructor passes every interval through
        ''' DRAVOLIOVisualClock, so the period in use may differ from the argument.
        ''' </summary>
        Private Const DEFAULT_INTERVAL_MS As Integer = 15

        ''' <summary>
        ''' Stays Nothing whenever a post delegate was given. It is also Nothing if the constructor
        ''' ran on a thread with no current context, and in both cases the fallback path cannot
        ''' post.
        ''' </summary>
        Private ReadOnly _context As System.Threading.SynchronizationContext
        Private ReadOnly _intervalMs As Integer
        Private ReadOnly _callback As Action
        Private ReadOnly _postToUiThread As Func(Of Action, Boolean)
        ''' <summary>
        ''' When True, a rejected post stops the clock instead of trying _context.
        ''' </summary>
        Private ReadOnly _officialDispatcherRequired As Boolean
        ''' <summary>
        ''' Guards _running, _callbackPending, _disposed and _timer, which both the timer thread and
        ''' the UI thread touch.
        ''' </summary>
        Private ReadOnly _gate As New Object

        Private _timer As System.Threading.Timer
        Private _running As Boolean = False
        ''' <summary>
        ''' Set by OnTimer before posting and cleared once the posted callback runs or the handoff
        ''' fails, so at most one UI callback is outstanding.
        ''' </summary>
        Private _callbackPending As Boolean = False
        Private _disposed As Boolean = False

        Friend Sub New(callback As Action,
                       Optional intervalMs As Integer = DEFAULT_INTERVAL_MS,
                       Optional postToUiThread As Func(Of Action, Boolean) = Nothing)
            If callback Is Nothing Then Throw New ArgumentNullException(NameOf(callback))
            _callback = callback
            ' The stored period comes from DRAVOLIOVisualClock, not directly from the argument.
            _intervalMs = DRAVOLIOVisualClock.NormalizeVisualPulseIntervalMs(intervalMs)
            _postToUiThread = postToUiThread
            _officialDispatcherRequired = (postToUiThread IsNot Nothing)

            ' Compatibility fallback only.  The host should pass an
            ' explicit dispatcher/message-marshaler.
            _context = If(_officialDispatcherRequired, Nothing, System.Threading.SynchronizationContext.Current)
        End Sub

        Friend ReadOnly Property IsRunning As Boolean
            Get
                SyncLock _gate
                    Return _running
                End SyncLock
            End Get
        End Property

        Friend Sub Start()
            SyncLock _gate
                ' Start while already running does nothing, and after Dispose the clock cannot be
                ' restarted.
                If _disposed OrElse _running Then Return
                _running = True
                DRAVOLIOPerformanceSystem.RecordConsumerPressure(DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock, "DRAVOLIOScrollRepeatClock.Start")
                ' The timer is created on the first Start and reused after that, because Stop only
                ' parks it. The first pulse comes one period after Start, not immediately.
                If _timer Is Nothing Then
                    _timer = New System.Threading.Timer(AddressOf OnTimer, Nothing, _intervalMs, _intervalMs)
                Else
                    _timer.Change(_intervalMs, _intervalMs)
                End If
            End SyncLock
        End Sub

        Friend Sub [Stop]()
            SyncLock _gate
                If Not _running Then Return
                _running = False
                ' _timer stays allocated so a later Start can reschedule it; _callbackPending is
                ' left for the in-flight callback to clear.
                If _timer IsNot Nothing Then _timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread.
        ''' </summary>
        Private Sub OnTimer(state As Object)
            SyncLock _gate
                ' Skipping while a callback is pending paces pulses to the UI. With a 15 ms period
                ' and a 40 ms callback, the two ticks in between are dropped.
                If _disposed OrElse Not _running OrElse _callbackPending Then Return
                _callbackPending = True
            End SyncLock

            ' A False result from the post delegate means rejection and stops the clock. With no
            ' delegate configured, the call returns False and _officialDispatcherRequired is
            ' False, so control falls through to the captured context.
            If Not TryPostToOfficialUiDispatcher() Then
                If _officialDispatcherRequired Then
                    StopAfterOfficialDispatcherUnavailable()
                    Return
                End If
                ' With no captured context either, the clock stops without any report.
                If Not TryPostToCapturedContextFallback() Then StopAfterCapturedContextUnavailable()
            End If
        End Sub

        Private Function TryPostToOfficialUiDispatcher() As Boolean
            If _postToUiThread Is Nothing Then Return False
            Try
                Return _postToUiThread(AddressOf RunCallbackOnOfficialUiDispatcher)
            Catch ex As Exception
                ' The exception stops the clock and is reported here. Returning True keeps OnTimer
                ' from also treating it as a rejection, so it is reported only once.
                StopAfterDispatcherUnavailableCore()
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOScrollRepeatClock.PostToUiThread")
                Return True
            End Try
        End Function

        Private Function TryPostToCapturedContextFallback() As Boolean
            If _context Is Nothing Then Return False
            Try
                _context.Post(AddressOf RunCallbackOnCapturedContext, Nothing)
                Return True
            Catch ex As Exception
                ' Same handling as the dispatcher path: stop, report once, and return True so
                ' OnTimer does nothing more.
                StopAfterDispatcherUnavailableCore()
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOScrollRepeatClock.CapturedContextFallback")
                Return True
            End Try
        End Function

        Private Sub StopAfterOfficialDispatcherUnavailable()
            StopAfterDispatcherUnavailableCore()
            DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(
                New InvalidOperationException(
                    "Scroll repeat pulse was rejected by the official UI dispatcher. " &
                    "The clock was stopped to avoid posting through a stale captured SynchronizationContext."),
                "DRAVOLIOScrollRepeatClock.OfficialDispatcherUnavailable")
        End Sub

        Private Sub StopAfterCapturedContextUnavailable()
            StopAfterDispatcherUnavailableCore()
        End Sub

        Private Sub StopAfterDispatcherUnavailableCore()
            ' The timer is copied under the lock and changed outside it. The
            ' ObjectDisposedException catch covers Dispose disposing that timer in between.
            Dim timer As System.Threading.Timer = Nothing
            SyncLock _gate
                ' After Dispose only the pending flag is cleared, since Dispose has already
                ' stopped everything.
                If _disposed Then
                    _callbackPending = False
                    Return
                End If
                _running = False
                _callbackPending = False
                timer = _timer
            End SyncLock

            If timer IsNot Nothing Then
                Try
                    timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                Catch ex As ObjectDisposedException
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Gives the post delegate a parameterless Action while sharing the state-taking method
        ''' used by the context path.
        ''' </summary>
        Private Sub RunCallbackOnOfficialUiDispatcher()
            RunCallbackOnCapturedContext(Nothing)
        End Sub

        Private Sub RunCallbackOnCapturedContext(state As Object)
            SyncLock _gate
                ' The clock may have been stopped or disposed between posting and running. In that
                ' case the pulse is discarded and the pending flag released.
                If _disposed OrElse Not _running Then
                    _callbackPending = False
                    Return
                End If
            End SyncLock

            Try
                DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock, "DRAVOLIOScrollRepeatClock.RunCallback")
                ' Invoked outside _gate so that timer-thread ticks waiting on the lock are not
                ' held up by UI work.
                _callback()
            Catch ex As Exception
                ' The callback failed on the UI/control pulse: stop the clock
                ' before reporting so it cannot keep firing.
                StopAfterCallbackFailure()
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOScrollRepeatClock.RunCallback")
            Finally
                ' Released on every outcome so the next tick can post again.
                SyncLock _gate
                    _callbackPending = False
                End SyncLock
            End Try
        End Sub

        ''' <summary>
        ''' Uses the same stop sequence as StopAfterDispatcherUnavailableCore, applied to callback
        ''' exceptions.
        ''' </summary>
        Private Sub StopAfterCallbackFailure()
            Dim timer As System.Threading.Timer = Nothing
            SyncLock _gate
                If _disposed Then
                    _callbackPending = False
                    Return
                End If
                _running = False
                _callbackPending = False
                timer = _timer
            End SyncLock

            If timer IsNot Nothing Then
                Try
                    timer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                Catch ex As ObjectDisposedException
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim timer As System.Threading.Timer = Nothing
            ' A second call returns at once. The timer reference is cleared under the lock and
            ' disposed outside it, which is why the stop helpers tolerate ObjectDisposedException.
            SyncLock _gate
                If _disposed Then Return
                _disposed = True
                _running = False
                _callbackPending = False
                timer = _timer
                _timer = Nothing
            End SyncLock

            If timer IsNot Nothing Then timer.Dispose()
        End Sub

    End Class

End Namespace
