' Wraps the float subsystem behind one object. The constructor builds the registry, shared runtime
' state, policy engine, host, transition engine, focus manager, coordinator, input router and
' presenter, then wires them together. Show, close and query calls go to the coordinator. Pointer,
' keyboard, text, IME and focus events go to the input router. Render hands the host to the
' presenter for drawing. The host's invalidation is re-raised as this class's Invalidated event so
' the owner knows to repaint. Once the runtime is disposed, each method returns a neutral result
' such as Nothing, False, 0 or a rejection and does not reach the parts.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Motion
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports System.Windows.Forms

Namespace FloatRuntime

''' <summary>
''' Disposable so that the host event handler is removed and the coordinator is shut down when the
''' owner is finished with the runtime.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRuntime
    Implements IDisposable

    Private ReadOnly _registry As DRAVOLIOFloatRegistry

    ''' <summary>
    ''' This one instance is handed to both the coordinator and the input router.
    ''' </summary>
    Private ReadOnly _state As DRAVOLIOFloatRuntimeState

    Private ReadOnly _policy As DRAVOLIOFloatPolicyEngine

    Private ReadOnly _host As DRAVOLIOFloatHost

    Private ReadOnly _transitionEngine As DRAVOLIOFloatTransitionEngine

    ''' <summary>
    ''' The same instance goes to the coordinator and the input router and is also exposed through
    ''' FocusManager.
    ''' </summary>
    Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager

    Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator

    Private ReadOnly _inputRouter As DRAVOLIOFloatInputRouter

    ''' <summary>
    ''' Used only by Render and never passed to the coordinator or the router.
    ''' </summary>
    Private ReadOnly _presenter As DRAVOLIOFloatHostPresenter

    ''' <summary>
    ''' Set only at the end of Dispose; calling Shutdown on its own leaves this False.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Both arguments are optional and are passed on as given: the frame clock goes to the
    ''' transition engine, and the UI-thread posting delegate goes to the coordinator.
    ''' </summary>
    Friend Sub New(
        Optional motionFrameClock As DRAVOLIOMotionFrameClock = Nothing,
        Optional postToUiThread As Func(Of Action, Boolean) = Nothing)

        _registry = New DRAVOLIOFloatRegistry()
        _state = New DRAVOLIOFloatRuntimeState()
        _policy = New DRAVOLIOFloatPolicyEngine()
        _host = New DRAVOLIOFloatHost()
        _presenter = New DRAVOLIOFloatHostPresenter()

        ' Created after the host because it receives the host's RequestInvalidate as its callback,
        ' through which it requests redraws.
        _transitionEngine = New DRAVOLIOFloatTransitionEngine(
            AddressOf _host.RequestInvalidate,
            motionFrameClock)

        _focusManager = New DRAVOLIOFloatFocusManager()

        ' The coordinator needs every part created above, and the input router below needs the
        ' coordinator, so construction must follow this order.
        _coordinator = New DRAVOLIOFloatCoordinator(
            _registry,
            _state,
            _policy,
            _host,
            _transitionEngine,
            _focusManager,
            postToUiThread)

        _inputRouter = New DRAVOLIOFloatInputRouter(
            _coordinator,
            _state,
            _host,
            _focusManager)

        ' Subscribed last, once all parts exist. Dispose removes this same handler.
        AddHandler _host.Invalidated, AddressOf OnHostInvalidated
    End Sub

    Friend ReadOnly Property Registry As DRAVOLIOFloatRegistry
        Get
            Return _registry
        End Get
    End Property

    Friend ReadOnly Property AvailableBoundsPx As SKRect
        Get
            Return _host.AvailableBoundsPx
        End Get
    End Property

    Friend ReadOnly Property InputRouter As DRAVOLIOFloatInputRouter
        Get
            Return _inputRouter
        End Get
    End Property

    Friend ReadOnly Property Host As DRAVOLIOFloatHost
        Get
            Return _host
        End Get
    End Property

    Friend ReadOnly Property FocusManager As DRAVOLIOFloatFocusManager
        Get
            Return _focusManager
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the host, and AvailableBoundsPx reads the value back from the host.
    ''' </summary>
    Friend Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)
        _host.SetAvailableBoundsPx(availableBoundsPx)
    End Sub

    Friend Sub RegisterDefaultFloats()
        DRAVOLIOFloatBootstrap.RegisterDefaultFloats(_registry)
    End Sub

    ''' <summary>
    ''' Returns Nothing after disposal. Otherwise it records a state refresh for performance
    ''' tracking and then delegates to the coordinator.
    ''' </summary>
    Friend Function Show(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
        If _disposed Then Return Nothing
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.FloatRuntime, "DRAVOLIOFloatRuntime.Show")
        Return _coordinator.Show(request)
    End Function

    ''' <summary>
    ''' Unlike Show, a disposed runtime returns a Rejected result with a message, so callers can
    ''' tell why nothing opened.
    ''' </summary>
    Friend Function ShowEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
        If _disposed Then Return DRAVOLIOFloatShowResult.Rejected("Float runtime is disposed.")
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.FloatRuntime, "DRAVOLIOFloatRuntime.ShowEx")
        Return _coordinator.ShowEx(request)
    End Function

    ''' <summary>
    ''' Returns False once disposed. Otherwise it records a state refresh and passes the handle and
    ''' reason to the coordinator, with False as the third argument.
    ''' </summary>
    Friend Function Close(handle As DRAVOLIOFloatHandle, Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Boolean
        If _disposed Then Return False
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.FloatRuntime, "DRAVOLIOFloatRuntime.Close")
        Return _coordinator.Close(handle, reason, False)
    End Function

    ''' <summary>
    ''' Returns the coordinator's count, or 0 once disposed. Unlike Close, it records no performance
    ''' sample.
    ''' </summary>
    Friend Function CloseByOwner(
        ownerKey As String,
        Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic) As Integer

        If _disposed Then Return 0
        Return _coordinator.CloseByOwner(ownerKey, reason)
    End Function

    Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
        If _disposed Then Return False
        Return _coordinator.IsOpen(handle)
    End Function

    ''' <summary>
    ''' Draws nothing once the runtime is disposed.
    ''' </summary>
    Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
        If _disposed Then Return
        _presenter.Render(_host, canvas, ctx)
    End Sub

    Friend Function HasAnyFloatVisual() As Boolean
        If _disposed Then Return False
        Return _inputRouter.HasAnyFloatVisual()
    End Function

    Friend Function HasInteractiveFloat() As Boolean
        If _disposed Then Return False
        Return _inputRouter.HasInteractiveFloat()
    End Function

    Friend Function HasBlockingFloat() As Boolean
        If _disposed Then Return False
        Return _inputRouter.HasBlockingFloat()
    End Function

    Friend Function IsPointerOwnedByFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If _disposed Then Return False
        Return _inputRouter.IsPointerOwnedByFloat(ctx, ptPx)
    End Function

    ''' <summary>
    ''' Move, down and wheel events record an input sample before routing; up, key, text and IME
    ''' routes record none. A disposed runtime reports the move as not handled.
    ''' </summary>
    Friend Function RoutePointerMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As DRAVOLIOFloatPointerMoveRoutingResult
        If _disposed Then Return DRAVOLIOFloatPointerMoveRoutingResult.NotHandled()
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.FloatRuntime, "DRAVOLIOFloatRuntime.RoutePointerMove")
        Return _inputRouter.RoutePointerMove(ctx, ptPx)
    End Function

    Friend Function RoutePointerDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        If _disposed Then Return False
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.FloatRuntime, "DRAVOLIOFloatRuntime.RoutePointerDown")
        Return _inputRouter.RoutePointerDown(ctx, ptPx, button)
    End Function

    Friend Function RoutePointerUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean
        If _disposed Then Return False
        Return _inputRouter.RoutePointerUp(ctx, ptPx, button)
    End Function

    Friend Function RoutePointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
        If _disposed Then Return False
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.FloatRuntime, "DRAVOLIOFloatRuntime.RoutePointerWheel")
        Return _inputRouter.RoutePointerWheel(ctx, ptPx, delta)
    End Function

    Friend Function RouteKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If _disposed Then Return False
        Return _inputRouter.RouteKeyDown(ctx, keyCode)
    End Function

    Friend Function RouteKeyUp(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If _disposed Then Return False
        Return _inputRouter.RouteKeyUp(ctx, keyCode)
    End Function

    Friend Function RouteTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
        If _disposed Then Return False
        Return _inputRouter.RouteTextInput(ctx, text)
    End Function

    Friend Function RouteWin32ImeMessage(
        ctx As DRAVOLIOThemeContext,
        hwnd As IntPtr,
        message As Integer,
        wParam As IntPtr,
        lParam As IntPtr) As Boolean

        If _disposed Then Return False
        Return _inputRouter.RouteWin32ImeMessage(ctx, hwnd, message, wParam, lParam)
    End Function

    Friend Sub HostLostFocus()
        If _disposed Then Return
        _inputRouter.HostLostFocus()
    End Sub

    Friend Function RouteEscapeKey() As Boolean
        If _disposed Then Return False
        Return _inputRouter.RouteEscapeKey()
    End Function

    Friend Function RouteOutsidePointerForSlot(slot As DRAVOLIOFloatSlot) As Boolean
        If _disposed Then Return False
        Return _inputRouter.RouteOutsidePointerForSlot(slot)
    End Function

    Friend Function RouteOutsidePointerToHandle(handle As DRAVOLIOFloatHandle) As Boolean
        If _disposed Then Return False
        Return _inputRouter.RouteOutsidePointerToHandle(handle)
    End Function

    ''' <summary>
    ''' Closes floats through the coordinator but leaves the runtime usable, because _disposed is
    ''' not set here. Any exception is swallowed and reported through the silencer instead of
    ''' reaching the caller.
    ''' </summary>
    Friend Sub Shutdown()
        If _disposed Then Return
        Try
            _coordinator.Shutdown()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex,
                context:="DRAVOLIOFloatRuntime.Shutdown",
                memberName:=NameOf(Shutdown))
        End Try
    End Sub

    ''' <summary>
    ''' Each cleanup step has its own Try, so a failure while removing the handler still lets the
    ''' coordinator shut down. _disposed is set only after both steps, and later calls then return
    ''' at once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        Try
            RemoveHandler _host.Invalidated, AddressOf OnHostInvalidated
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex,
                context:="DRAVOLIOFloatRuntime.Dispose.RemoveHostHandler",
                memberName:=NameOf(Dispose))
        End Try

        Try
            _coordinator.Shutdown()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                ex,
                context:="DRAVOLIOFloatRuntime.Dispose.Shutdown",
                memberName:=NameOf(Dispose))
        End Try

        _disposed = True
    End Sub

    ''' <summary>
    ''' Raised each time the host raises its Invalidated event, with this runtime as the sender.
    ''' </summary>
    Friend Event Invalidated As EventHandler

    ''' <summary>
    ''' Exceptions thrown by Invalidated subscribers are caught here, so they do not travel back
    ''' into the host's invalidation call.
    ''' </summary>
    Private Sub OnHostInvalidated(sender As Object, e As EventArgs)
        Try
            RaiseEvent Invalidated(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                context:="DRAVOLIOFloatRuntime.Invalidated",
                memberName:=NameOf(OnHostInvalidated))
        End Try
    End Sub

End Class

End Namespace
