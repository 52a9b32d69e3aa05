' Wraps a SkiaSharp GL control's WinForms mouse, keyboard, focus, visibility and IME input and
' feeds each event into one routing pipeline that holds six participants registered in a fixed
' order. The constructor builds the per-area bridges first, then wraps them in participants, and
' only then optionally subscribes to native events, so routing is complete before any event can
' arrive. Each pointer handler raises a coordinator event, routes through the pipeline, then
' resyncs the horizontal resize cursor; keyboard and IME handlers also report whether the pipeline
' consumed the input. Components such as the top bar, menu bar, float runtime and pointer routers
' are attached later through methods that forward to the same bridge instances the participants
' hold. A `_disposed` flag makes most entry points no-ops once the coordinator or its control has
' been disposed.
Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports SkiaSharp.Views.Desktop

Namespace Host

    '==========================================================
    ' DRAVOLIOSkiaRootInputCoordinator
    ' ------------------------------------------------------------------
    ' Composition shell that wires the host-level input runtime from
    ' focused DRAVOLIO input slices.
    ' Responsibilities:
    '   - owns native host input attach/detach
    '   - registers root-flow participants
    ' Non-responsibilities:
    '   - does not duplicate float-frame, search, or popup policy
    '   - does not duplicate topbar drag/double-click state machines
    ' Important:
    '   - participants must not re-route already routed events
    '   - composite components must consume control-internal routing and
    '     keep returned events local to the owner component
    '   - keyboard routing must obey typed focus truth, not keyboard-capture churn
    '==========================================================
    Friend NotInheritable Class DRAVOLIOSkiaRootInputCoordinator
        Implements IDisposable

        ''' <summary>
        ''' The GL surface that is subscribed to. It receives focus on each supported pointer press
        ''' and is passed to the resize-cursor policy after every routed event.
        ''' </summary>
        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        ''' <summary>
        ''' Each bridge instance is shared: the same object is wrapped by a participant in
        ''' `RegisterDefaultParticipants` and is fed by the `Attach`/`Clear` methods below.
        ''' Attaching a component here is therefore what the participant sees during routing.
        ''' </summary>
        Private ReadOnly _topBarInput As DRAVOLIOSkiaTopBarInputBridge
        Private ReadOnly _mainMenuBarInput As DRAVOLIOSkiaMainMenuBarInputBridge
        Private ReadOnly _floatInput As DRAVOLIOSkiaFloatInputBridge
        Private ReadOnly _compositionInput As DRAVOLIOSkiaCompositionInputBridge
        Private ReadOnly _applicationScrollInput As DRAVOLIOSkiaApplicationScrollInputBridge
        ''' <summary>
        ''' Owns routing, capture release and cursor re-sync. It receives the resize pulse provider
        ''' and the invalidate action unchanged from the constructor.
        ''' </summary>
        Private ReadOnly _pipeline As DRAVOLIOSkiaInputRoutingPipeline
        ''' <summary>
        ''' Never `Nothing` after construction, because the constructor substitutes a no-op when the
        ''' caller passes `Nothing`.
        ''' </summary>
        Private ReadOnly _invalidate As Action

        ''' <summary>
        ''' Set only at the end of `Dispose`, after teardown. `ForceReleaseAllCapture` checks this
        ''' flag, so setting it earlier would make `Dispose` skip the capture release.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Makes `Hook` and `Unhook` idempotent. Adding the same handlers twice would deliver every
        ''' event to the pipeline twice.
        ''' </summary>
        Private _hooked As Boolean
        ''' <summary>
        ''' Created lazily by `AttachNativeInput` and disposed and cleared by `DetachNativeInput`.
        ''' While it is `Nothing`, no IME messages reach `ProcessWin32ImeMessage` through the sink.
        ''' </summary>
        Private _imeMessageSink As DRAVOLIOWin32MessageSink

#Region "DRAVOLIO Coordinator"
        ''' <summary>
        ''' These events carry the raw client coordinates from the WinForms event args. They are
        ''' raised before pipeline routing, so listeners run first, and a throwing listener is
        ''' swallowed rather than stopping the route.
        ''' </summary>
        Friend Event PointerMoved(clientX As Single, clientY As Single)
        ''' <summary>
        ''' Raised only for left, right and middle buttons; other buttons are filtered out before
        ''' this event.
        ''' </summary>
        Friend Event PointerDown(clientX As Single, clientY As Single, button As Windows.Forms.MouseButtons)
        Friend Event PointerUp(clientX As Single, clientY As Single, button As Windows.Forms.MouseButtons)
        Friend Event PointerWheel(clientX As Single, clientY As Single, delta As Integer)
        Friend Event PointerLeft()
        Friend Event HostFocusLost()
#End Region

#Region "Property"
        ''' <summary>
        ''' Pure pass-through to the top-bar bridge with no disposed check, so it still reads and
        ''' writes the bridge after `Dispose`.
        ''' </summary>
        Friend Property UseMouseCaptureForTopBar As Boolean
            Get
                Return _topBarInput.UseMouseCapture
            End Get
            Set(value As Boolean)
                _topBarInput.UseMouseCapture = value
            End Set
        End Property

        Friend Property UseSmartTopBarMove As Boolean
            Get
                Return _topBarInput.UseSmartMove
            End Get
            Set(value As Boolean)
                _topBarInput.UseSmartMove = value
            End Set
        End Property

        Friend ReadOnly Property HasTopBar As Boolean
            Get
                Return _topBarInput.HasTopBar
            End Get
        End Property

        ''' <summary>
        ''' Reflects only the WinForms event subscriptions, not whether the IME sink exists.
        ''' </summary>
        Friend ReadOnly Property IsNativeInputAttached As Boolean
            Get
                Return _hooked
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' `sk`, `host` and `controls` must be non-null. `invalidate` may be `Nothing`, and
        ''' `resizePulseProvider` is passed to the pipeline without a check. When `autoHookInput` is
        ''' False, no input is routed until `AttachNativeInput` is called.
        ''' </summary>
        Friend Sub New(sk As SKGLControl,
                       host As ThemeHost,
                       controls As DRAVOLIOSkiaWinFormsControlsLayer,
                       resizePulseProvider As Func(Of Boolean),
                       invalidate As Action,
                       Optional autoHookInput As Boolean = True)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))

            _sk = sk
            _host = host
            _topBarInput = New DRAVOLIOSkiaTopBarInputBridge(_sk, _host)
            _mainMenuBarInput = New DRAVOLIOSkiaMainMenuBarInputBridge(_sk, _host)
            _floatInput = New DRAVOLIOSkiaFloatInputBridge(_host)
            _compositionInput = New DRAVOLIOSkiaCompositionInputBridge()
            _applicationScrollInput = New DRAVOLIOSkiaApplicationScrollInputBridge()
            ' For example, with `invalidate` = `Nothing`, every later `RequestInvalidate` calls
            ' this empty lambda instead of failing on a null delegate.
            _invalidate = If(invalidate, Sub()
                                         End Sub)
            ' The pipeline must exist before `RegisterDefaultParticipants` runs, because
            ' registration adds to it.
            _pipeline = New DRAVOLIOSkiaInputRoutingPipeline(_sk, resizePulseProvider, _invalidate)

            RegisterDefaultParticipants(controls)

            ' Hooking happens last so the first native event already finds every participant
            ' registered.
            If autoHookInput Then
                AttachNativeInput()
            End If
        End Sub
#End Region

#Region "Participants Dependency"
        ''' <summary>
        ''' Registration order is the pipeline's participant order, so moving a line changes which
        ''' area gets first claim on pointer and keyboard input.
        ''' </summary>
        Private Sub RegisterDefaultParticipants(controls As DRAVOLIOSkiaWinFormsControlsLayer)
            ' Overlay-first floats must see root input before the application
            ' stack, otherwise popup ownership and close policy are bypassed.
            _pipeline.Register(New DRAVOLIOSkiaFloatInputParticipant(_floatInput, _sk))

            ' Topbar is non-overlay shell but still host-first chrome.
            _pipeline.Register(New DRAVOLIOSkiaTopBarInputParticipant(_topBarInput))
            ' The main menu bar follows the top bar, so top-bar chrome is asked first.
            _pipeline.Register(New DRAVOLIOSkiaMainMenuBarInputParticipant(_mainMenuBarInput))

            ' Composition layer is the highest stack-owned widget/list plane.
            _pipeline.Register(New DRAVOLIOSkiaCompositionInputParticipant(_compositionInput, _sk))
            ' Application scroll follows composition, so composition routers get first claim on
            ' the same pointer event.
            _pipeline.Register(New DRAVOLIOSkiaApplicationScrollInputParticipant(_applicationScrollInput, _sk))

            ' Overlay WinForms controls stay below stack widgets.
            _pipeline.Register(New DRAVOLIOSkiaControlsInputParticipant(_sk, _host, controls))
            ' Keyboard ownership uses the same participant order as routed
            ' input, but the pipeline asks each participant for typed keyboard
            ' focus instead of inventing keyboard-capture snapshots.
        End Sub
#End Region

#Region "Capture Forwarding"
        ''' <summary>
        ''' Installs an owner-tagged set of pointer callbacks on the composition bridge. The
        ''' disposed check comes before the null check, so a disposed coordinator silently ignores
        ''' even a `Nothing` owner. The same owner is what `ClearCompositionPointerRouter` receives.
        ''' </summary>
        Friend Sub AttachCompositionPointerRouter(owner As Object,
                                                  pointerDown As Func(Of Integer, Integer, Windows.Forms.MouseButtons, Boolean),
                                                  pointerMove As Func(Of Integer, Integer, Boolean),
                                                  pointerUp As Func(Of Integer, Integer, Windows.Forms.MouseButtons, Boolean),
                                                  pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                                  pointerLeave As Func(Of Boolean),
                                                  pointerCancel As Func(Of Boolean))
            If _disposed Then Return
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _compositionInput.AttachRouter(owner, pointerDown, pointerMove, pointerUp, pointerWheel, pointerLeave, pointerCancel)
        End Sub

        ''' <summary>
        ''' Forwards the owner to the bridge. `Dispose` uses the parameterless bridge overload
        ''' instead of this method.
        ''' </summary>
        Friend Sub ClearCompositionPointerRouter(owner As Object)
            If _disposed Then Return
            _compositionInput.ClearRouter(owner)
        End Sub

        ''' <summary>
        ''' Same shape as the composition variant, plus `wantsPointer` and `hasCapture` callbacks.
        ''' Unlike the composition variant, it does not reject a `Nothing` owner here.
        ''' </summary>
        Friend Sub AttachApplicationScrollPointerRouter(owner As Object,
                                                        pointerDown As Func(Of Integer, Integer, Windows.Forms.MouseButtons, Boolean),
                                                        pointerMove As Func(Of Integer, Integer, Boolean),
                                                        pointerUp As Func(Of Integer, Integer, Windows.Forms.MouseButtons, Boolean),
                                                        pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                                        pointerLeave As Func(Of Boolean),
                                                        pointerCancel As Func(Of Boolean),
                                                        wantsPointer As Func(Of Integer, Integer, Boolean),
                                                        hasCapture As Func(Of Boolean))
            If _disposed Then Return
            _applicationScrollInput.AttachRouter(owner, pointerDown, pointerMove, pointerUp, pointerWheel, pointerLeave, pointerCancel, wantsPointer, hasCapture)
        End Sub

        Friend Sub ClearApplicationScrollPointerRouter(owner As Object)
            If _disposed Then Return
            _applicationScrollInput.ClearRouter(owner)
        End Sub
#End Region

#Region "Attachs"
        ''' <summary>
        ''' Ignored after disposal. Otherwise it hands the component and its logical-rect provider
        ''' to the shared bridge, then requests a redraw so the change is painted.
        ''' </summary>
        Friend Sub AttachTopBar(topBar As Privarex.UI.Components.DRAVOLIOTopBarComponent, getTopBarLogicalRect As Func(Of SkiaSharp.SKRect))
            If _disposed Then Return

            ' Host-level gateway bootstrap: wire the already-created shell topbar
            ' into the bridge so drag/double-click runtime can live in host input.
            _topBarInput.Attach(topBar, getTopBarLogicalRect)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' `Dispose` calls the bridge's `Detach` with `Nothing` directly rather than going through
        ''' this method.
        ''' </summary>
        Friend Sub DetachTopBar(topBar As Privarex.UI.Components.DRAVOLIOTopBarComponent)
            If _disposed Then Return
            _topBarInput.Detach(topBar)
            RequestInvalidate()
        End Sub

        Friend Sub AttachMainMenuBar(menuBar As Privarex.UI.Components.DRAVOLIOMenuBar, getMainMenuBarLogicalRect As Func(Of SkiaSharp.SKRect))
            If _disposed Then Return

            _mainMenuBarInput.Attach(menuBar, getMainMenuBarLogicalRect)
            RequestInvalidate()
        End Sub

        Friend Sub DetachMainMenuBar(menuBar As Privarex.UI.Components.DRAVOLIOMenuBar)
            If _disposed Then Return
            _mainMenuBarInput.Detach(menuBar)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Each half is guarded separately, so after `DetachNativeInput` a new call both
        ''' re-subscribes and creates a fresh IME sink. Repeated calls add nothing.
        ''' </summary>
        Friend Sub AttachNativeInput()
            If _disposed Then Return

            If Not _hooked Then
                Hook()
            End If

            If _imeMessageSink Is Nothing Then
                _imeMessageSink = New DRAVOLIOWin32MessageSink(_sk, AddressOf ProcessWin32ImeMessage)
            End If
        End Sub

        ' Detaching native input removes host event subscriptions only.
        ' Tooltip runtime/timelines remain alive and are torn down by
        ' the Runtime.Dispose() path, not by this lifecycle boundary.
        Friend Sub DetachNativeInput()
            ' The field is cleared even if the sink's `Dispose` throws, so a later
            ' `AttachNativeInput` always builds a new sink.
            If _imeMessageSink IsNot Nothing Then
                Try
                    _imeMessageSink.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "DetachNativeInput")
                End Try
                _imeMessageSink = Nothing
            End If

            Unhook()
        End Sub

        ''' <summary>
        ''' Subscribes thirteen control events. The `Disposed` subscription ties the coordinator's
        ''' lifetime to the control, and `_hooked` is set only after every `AddHandler` has run.
        ''' </summary>
        Private Sub Hook()
            If _hooked Then Return

            AddHandler _sk.MouseMove, AddressOf OnSkMouseMove
            AddHandler _sk.MouseDown, AddressOf OnSkMouseDown
            AddHandler _sk.MouseUp, AddressOf OnSkMouseUp
            AddHandler _sk.MouseWheel, AddressOf OnSkMouseWheel
            AddHandler _sk.MouseEnter, AddressOf OnSkMouseEnter
            AddHandler _sk.MouseLeave, AddressOf OnSkMouseLeave
            AddHandler _sk.GotFocus, AddressOf OnSkGotFocus
            AddHandler _sk.VisibleChanged, AddressOf OnSkVisibleChanged

            AddHandler _sk.KeyDown, AddressOf OnSkKeyDown
            AddHandler _sk.KeyUp, AddressOf OnSkKeyUp

            AddHandler _sk.KeyPress, AddressOf OnSkKeyPress

            AddHandler _sk.LostFocus, AddressOf OnSkLostFocus
            AddHandler _sk.Disposed, AddressOf OnSkDisposed

            _hooked = True
        End Sub

        ''' <summary>
        ''' Removal failures are swallowed and logged through the silencer, and `_hooked` is cleared
        ''' afterwards regardless, so a later `Hook` subscribes again.
        ''' </summary>
        Private Sub Unhook()
            If Not _hooked Then Return

            Try
                RemoveHandler _sk.MouseMove, AddressOf OnSkMouseMove
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.MouseDown, AddressOf OnSkMouseDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.MouseUp, AddressOf OnSkMouseUp
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.MouseWheel, AddressOf OnSkMouseWheel
                RemoveHandler _sk.MouseEnter, AddressOf OnSkMouseEnter
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.MouseLeave, AddressOf OnSkMouseLeave
                RemoveHandler _sk.GotFocus, AddressOf OnSkGotFocus
                RemoveHandler _sk.VisibleChanged, AddressOf OnSkVisibleChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.KeyDown, AddressOf OnSkKeyDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.KeyUp, AddressOf OnSkKeyUp
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.KeyPress, AddressOf OnSkKeyPress
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.LostFocus, AddressOf OnSkLostFocus
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            Try
                RemoveHandler _sk.Disposed, AddressOf OnSkDisposed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Unhook")
            End Try
            _hooked = False
        End Sub

        ''' <summary>
        ''' The adapters ignore `sender` and forward to the `Friend` entry points, so host code can
        ''' drive the same paths without native events.
        ''' </summary>
        Private Sub OnSkMouseMove(sender As Object, e As Windows.Forms.MouseEventArgs)
            MouseMove(e)
        End Sub

        Private Sub OnSkMouseDown(sender As Object, e As Windows.Forms.MouseEventArgs)
            MouseDown(e)
        End Sub

        Private Sub OnSkMouseUp(sender As Object, e As Windows.Forms.MouseEventArgs)
            MouseUp(e)
        End Sub

        Private Sub OnSkMouseWheel(sender As Object, e As Windows.Forms.MouseEventArgs)
            MouseWheel(e)
        End Sub

        ' Cursor ingress and focus gain are now the two authoritative pointer re-sync
        ' boundaries (native entry + deterministic reentry). VisibleChanged keeps the
        ' same truth for nested tab/page/viewer swaps where the host host is re-shown
        ' without producing a synthetic mouse sequence.
        Private Sub OnSkMouseEnter(sender As Object, e As EventArgs)
            ' Passes `force` = True so the pipeline re-syncs even when it would otherwise consider
            ' its pointer state current.
            SyncMouseFromCursor(True)
        End Sub

        Private Sub OnSkGotFocus(sender As Object, e As EventArgs)
            SyncMouseFromCursor(True)
        End Sub

        Private Sub OnSkVisibleChanged(sender As Object, e As EventArgs)
            ' Only becoming visible triggers a re-sync; hiding the control routes nothing.
            If _sk IsNot Nothing AndAlso _sk.Visible Then
                SyncMouseFromCursor(True)
            End If
        End Sub

        Private Sub OnSkMouseLeave(sender As Object, e As EventArgs)
            MouseLeave()
        End Sub

        Private Sub OnSkKeyDown(sender As Object, e As Windows.Forms.KeyEventArgs)
            KeyDown(e)
        End Sub

        Private Sub OnSkKeyUp(sender As Object, e As Windows.Forms.KeyEventArgs)
            KeyUp(e)
        End Sub

        Private Sub OnSkKeyPress(sender As Object, e As Windows.Forms.KeyPressEventArgs)
            KeyPress(e)
        End Sub

        Private Sub OnSkLostFocus(sender As Object, e As EventArgs)
            HostLostFocus()
        End Sub

        Private Sub OnSkDisposed(sender As Object, e As EventArgs)
            ' Runs the full teardown, which also unhooks the `Disposed` handler that is executing
            ' here.
            Dispose()
        End Sub
#End Region

#Region "Float Input"
        ''' <summary>
        ''' Ignored after disposal. The runtime is stored on the shared float bridge, so the float
        ''' participant registered first sees it on the next event.
        ''' </summary>
        Friend Sub AttachFloatRuntime(runtime As Privarex.UI.FloatRuntime.DRAVOLIOFloatRuntime)
            If _disposed Then Return

            ' Late runtime bootstrap: the stack exists before float controls/runtime,
            ' so float input must be attached once the runtime instance is created.
            _floatInput.AttachRuntime(runtime)
            RequestInvalidate()
        End Sub
#End Region

#Region "DRAVOLIO Cursor Intent"
        ''' <summary>
        ''' After the pipeline drops every capture, the resize cursor is recomputed so it matches
        ''' the post-release state. Ignored after disposal.
        ''' </summary>
        Friend Sub ForceReleaseAllCapture()
            If _disposed Then Return

            _pipeline.ForceReleaseAllCapture()
            SyncResizeCursorIntent()
        End Sub

        ''' <summary>
        ''' Defaults to a non-forced re-sync. The native enter, focus and visible handlers always
        ''' force it.
        ''' </summary>
        Friend Sub SyncMouseFromCursor(Optional force As Boolean = False)
            If _disposed Then Return

            _pipeline.SyncMouseFromCursor(force)
            SyncResizeCursorIntent()
        End Sub
#End Region

#Region "Input Processing"
        ''' <summary>
        ''' Moves are not filtered by button. Listeners of `PointerMoved` run before routing, and
        ''' the cursor is resynced after routing.
        ''' </summary>
        Friend Sub MouseMove(e As Windows.Forms.MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return

            RaisePointerMoved(e.X, e.Y)
            _pipeline.RoutePointerMove(CreatePointerArgs(e))
            SyncResizeCursorIntent()
        End Sub

        Friend Sub MouseDown(e As Windows.Forms.MouseEventArgs)
            ' Any button other than left, right or middle (for example XButton1) returns here, so
            ' no event is raised, focus is not taken and nothing is routed.
            If _disposed OrElse e Is Nothing OrElse Not IsSupportedPointerButton(e.Button) Then Return

            RaisePointerDown(e.X, e.Y, e.Button)
            ' Focus is taken before routing, so the surface owns keyboard focus when a participant
            ' handles the press. If focus changes, `GotFocus` can fire and force a pointer re-sync
            ' before the press itself is routed.
            FocusSurface()
            _pipeline.RoutePointerDown(CreatePointerArgs(e))
            SyncResizeCursorIntent()
        End Sub

        Friend Sub MouseUp(e As Windows.Forms.MouseEventArgs)
            ' Uses the same button filter as `MouseDown`, so every routed up pairs with a button
            ' that could have been routed down.
            If _disposed OrElse e Is Nothing OrElse Not IsSupportedPointerButton(e.Button) Then Return

            RaisePointerUp(e.X, e.Y, e.Button)
            _pipeline.RoutePointerUp(CreatePointerArgs(e))
            SyncResizeCursorIntent()
        End Sub

        ''' <summary>
        ''' The wheel is not button-filtered. `e.Delta` is forwarded both to `PointerWheel` and
        ''' inside the pointer args; WinForms reports it in multiples of 120 per notch on standard
        ''' wheels.
        ''' </summary>
        Friend Sub MouseWheel(e As Windows.Forms.MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Return

            RaisePointerWheel(e.X, e.Y, e.Delta)
            _pipeline.RoutePointerWheel(CreatePointerArgs(e))
            SyncResizeCursorIntent()
        End Sub

        ''' <summary>
        ''' Raises `PointerLeft`, routes a leave, then resyncs the cursor. It can be called directly
        ''' as well as from the native `MouseLeave`.
        ''' </summary>
        Friend Sub MouseLeave()
            If _disposed Then Return

            RaisePointerLeft()
            _pipeline.RoutePointerLeave()
            SyncResizeCursorIntent()
        End Sub

        ''' <summary>
        ''' Listeners are told first, then the pipeline drops focus-dependent state, then the cursor
        ''' is resynced.
        ''' </summary>
        Friend Sub HostLostFocus()
            If _disposed Then Return

            RaiseHostFocusLost()
            _pipeline.HostLostFocus()
            SyncResizeCursorIntent()
        End Sub

        ''' <summary>
        ''' Returns whether the pipeline consumed the key, and False when disposed or `e` is
        ''' `Nothing`. The native adapter discards this result and does not set `e.Handled`, so only
        ''' direct callers can use it.
        ''' </summary>
        Friend Function KeyDown(e As Windows.Forms.KeyEventArgs) As Boolean
            If _disposed OrElse e Is Nothing Then Return False

            Dim consumed As Boolean = _pipeline.RouteKeyDown(e)
            SyncResizeCursorIntent()
            Return consumed
        End Function

        Friend Function KeyUp(e As Windows.Forms.KeyEventArgs) As Boolean
            If _disposed OrElse e Is Nothing Then Return False

            Dim consumed As Boolean = _pipeline.RouteKeyUp(e)
            SyncResizeCursorIntent()
            Return consumed
        End Function

        ''' <summary>
        ''' Character input is routed as text input, separately from the `KeyDown`/`KeyUp` path.
        ''' </summary>
        Friend Function KeyPress(e As Windows.Forms.KeyPressEventArgs) As Boolean
            If _disposed OrElse e Is Nothing Then Return False

            Dim consumed As Boolean = _pipeline.RouteTextInput(e)
            SyncResizeCursorIntent()
            Return consumed
        End Function

        ''' <summary>
        ''' Installed as the IME sink's callback. It returns the pipeline's consumed flag, and False
        ''' after disposal.
        ''' </summary>
        Friend Function ProcessWin32ImeMessage(m As Windows.Forms.Message) As Boolean
            If _disposed Then Return False

            Dim consumed As Boolean = _pipeline.RouteWin32ImeMessage(m)
            SyncResizeCursorIntent()
            Return consumed
        End Function

        ''' <summary>
        ''' Each `Raise` helper isolates listener exceptions at the input boundary so a failing
        ''' subscriber cannot abort the routing that follows.
        ''' </summary>
        Private Sub RaisePointerMoved(clientX As Single, clientY As Single)
            Try
                RaiseEvent PointerMoved(clientX, clientY)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerMoved", "RaisePointerMoved")
            End Try
        End Sub

        Private Sub RaisePointerDown(clientX As Single, clientY As Single, button As Windows.Forms.MouseButtons)
            Try
                RaiseEvent PointerDown(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerDown", "RaisePointerDown")
            End Try
        End Sub

        Private Sub RaisePointerUp(clientX As Single, clientY As Single, button As Windows.Forms.MouseButtons)
            Try
                RaiseEvent PointerUp(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerUp", "RaisePointerUp")
            End Try
        End Sub

        Private Sub RaisePointerWheel(clientX As Single, clientY As Single, delta As Integer)
            Try
                RaiseEvent PointerWheel(clientX, clientY, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerWheel", "RaisePointerWheel")
            End Try
        End Sub

        Private Sub RaisePointerLeft()
            Try
                RaiseEvent PointerLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerLeft", "RaisePointerLeft")
            End Try
        End Sub

        Private Sub RaiseHostFocusLost()
            Try
                RaiseEvent HostFocusLost()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.HostFocusLost", "RaiseHostFocusLost")
            End Try
        End Sub
#End Region

#Region "Host Hit Testing"
        ''' <summary>
        ''' The coordinates are not used. The result depends only on whether the float bridge
        ''' reports any blocking float, so every point gives the same answer.
        ''' </summary>
        Friend Function IsPointerBlockedByModalFloat(clientX As Single, clientY As Single) As Boolean
            If _disposed Then Return False
            Return _floatInput.HasBlockingFloat()
        End Function

        ''' <summary>
        ''' Unlike the modal check, this one is point-specific: the client coordinates become an
        ''' `SKPoint` for the float bridge's ownership test.
        ''' </summary>
        Friend Function IsPointerBlockedByFloat(clientX As Single, clientY As Single) As Boolean
            If _disposed Then Return False
            Return _floatInput.IsPointerOwnedByFloat(New SkiaSharp.SKPoint(clientX, clientY))
        End Function
#End Region

#Region "Event Helpers"
        ''' <summary>
        ''' Exact equality against single buttons. For example, `MouseButtons.XButton1` or
        ''' `MouseButtons.None` yields False.
        ''' </summary>
        Private Shared Function IsSupportedPointerButton(button As Windows.Forms.MouseButtons) As Boolean
            Return button = Windows.Forms.MouseButtons.Left OrElse
                   button = Windows.Forms.MouseButtons.Right OrElse
                   button = Windows.Forms.MouseButtons.Middle
        End Function

        ''' <summary>
        ''' Combines the event's client coordinates, button and delta with the screen-space cursor
        ''' position read at the moment the args are built.
        ''' </summary>
        Private Shared Function CreatePointerArgs(e As Windows.Forms.MouseEventArgs) As DRAVOLIOSkiaPointerInputArgs
            Return New DRAVOLIOSkiaPointerInputArgs(e.X, e.Y, e.Button, e.Delta, Windows.Forms.Cursor.Position)
        End Function

        ''' <summary>
        ''' A failure to focus is swallowed, so the press is still routed afterwards.
        ''' </summary>
        Private Sub FocusSurface()
            Try
                _sk.Focus()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "FocusSurface")
            End Try
        End Sub

        ''' <summary>
        ''' Used after every component attach or detach. Exceptions from the host's redraw action
        ''' are swallowed.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "RequestInvalidate")
            End Try
        End Sub

        ''' <summary>
        ''' Called after every routed event, capture release and re-sync. A failing cursor update is
        ''' swallowed so it never interrupts input handling.
        ''' </summary>
        Private Sub SyncResizeCursorIntent()
            Try
                Components.DRAVOLIOResizeInteractionPolicy.SyncHorizontalResizeCursor(_sk)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSkiaRootInputCoordinator.ResizeCursorIntent", "SyncResizeCursorIntent")
            End Try
        End Sub
#End Region

#Region "Disposables"
        ''' <summary>
        ''' A second call returns immediately. Captures are released while `_disposed` is still
        ''' False, because `ForceReleaseAllCapture` would otherwise return early; native input is
        ''' then detached and both routers cleared.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            Try
                ForceReleaseAllCapture()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Dispose")
            End Try
            Try
                DetachNativeInput()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "Dispose")
            End Try

            _compositionInput.ClearRouter()
            _applicationScrollInput.ClearRouter()

            ' From here on, the guarded entry points ignore calls; the remaining steps call the
            ' bridges directly and so do not depend on this flag.
            _disposed = True
            ' Detaching with `Nothing` is the bridge-level teardown for the bars, paired with
            ' clearing the float runtime.
            _topBarInput.Detach(Nothing)
            _mainMenuBarInput.Detach(Nothing)
            _floatInput.ClearRuntime()
        End Sub
#End Region

    End Class

End Namespace
