' Gives SDK callers access to the root input coordinator's settings and operations, and
' re-publishes its pointer and focus events. Every property and method runs its work through one
' of two InvokeOnUiThread overloads. These call the root host's UI-thread invoker, capture any
' exception thrown inside, and rethrow it on the caller's thread wrapped in
' InvalidOperationException. They also throw when the host did not run the delegate. The disposal
' check is a callback supplied by the owner, so this class has no disposed state of its own.
Imports Privarex.UI.Host
Imports System.Windows.Forms

Namespace Application
    ''' <summary>
    ''' Input fасад DRAVOLIOApplicationWindow. Наружу отдает только понятные SDK-операции и SDK-события.
    ''' Внутри маршрутизация делегируется root-owned input coordinator.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowInput

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        ''' <summary>
        ''' The owner's disposal check runs before each marshaled call and again after a call that
        ''' did not run, so a disposed owner reports its own exception rather than the host-missing
        ''' message.
        ''' </summary>
        Private ReadOnly _throwIfDisposed As Action

        ''' <summary>
        ''' Arguments from the coordinator are passed through unchanged; each public event is raised
        ''' only from the matching private handler below.
        ''' </summary>
        Public Event PointerMoved(clientX As Single, clientY As Single)
        Public Event PointerDown(clientX As Single, clientY As Single, button As MouseButtons)
        Public Event PointerUp(clientX As Single, clientY As Single, button As MouseButtons)
        Public Event PointerWheel(clientX As Single, clientY As Single, delta As Integer)
        Public Event PointerLeft()
        Public Event HostFocusLost()

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, input As DRAVOLIOSkiaRootInputCoordinator, throwIfDisposed As Action)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            If throwIfDisposed Is Nothing Then Throw New ArgumentNullException(NameOf(throwIfDisposed))

            _rootHost = rootHost
            _input = input
            _throwIfDisposed = throwIfDisposed

            ' All six coordinator events are hooked once, at construction; each maps to a handler
            ' that raises the public event of the same name.
            AddHandler _input.PointerMoved, AddressOf Input_PointerMoved
            AddHandler _input.PointerDown, AddressOf Input_PointerDown
            AddHandler _input.PointerUp, AddressOf Input_PointerUp
            AddHandler _input.PointerWheel, AddressOf Input_PointerWheel
            AddHandler _input.PointerLeft, AddressOf Input_PointerLeft
            AddHandler _input.HostFocusLost, AddressOf Input_HostFocusLost
        End Sub

        ''' <summary>
        ''' Включает capture мыши на title-line/topbar region.
        ''' </summary>
        Public Property UseMouseCaptureForTopBar As Boolean
            Get
                ' If the host did not run the read, the getter throws instead of returning False.
                Return InvokeOnUiThread(Function() _input.UseMouseCaptureForTopBar,
                                        "DRAVOLIOApplicationWindow.Input.UseMouseCaptureForTopBar.Get")
            End Get
            Set(value As Boolean)
                ' The assignment runs on the UI thread; the caller's thread gets control back only
                ' after the host reports the call as done.
                InvokeOnUiThread(Sub() _input.UseMouseCaptureForTopBar = value,
                                 "DRAVOLIOApplicationWindow.Input.UseMouseCaptureForTopBar.Set")
            End Set
        End Property

        ''' <summary>
        ''' Поддерживает текущий smart rectangle-based topbar move.
        ''' </summary>
        Public Property UseSmartTopBarMove As Boolean
            Get
                Return InvokeOnUiThread(Function() _input.UseSmartTopBarMove,
                                        "DRAVOLIOApplicationWindow.Input.UseSmartTopBarMove.Get")
            End Get
            Set(value As Boolean)
                InvokeOnUiThread(Sub() _input.UseSmartTopBarMove = value,
                                 "DRAVOLIOApplicationWindow.Input.UseSmartTopBarMove.Set")
            End Set
        End Property

        Public ReadOnly Property HasTopBar As Boolean
            Get
                Return InvokeOnUiThread(Function() _input.HasTopBar,
                                        "DRAVOLIOApplicationWindow.Input.HasTopBar.Get")
            End Get
        End Property

        Public ReadOnly Property IsNativeInputAttached As Boolean
            Get
                Return InvokeOnUiThread(Function() _input.IsNativeInputAttached,
                                        "DRAVOLIOApplicationWindow.Input.IsNativeInputAttached.Get")
            End Get
        End Property

        Public Sub AttachNativeInput()
            InvokeOnUiThread(Sub() _input.AttachNativeInput(),
                             "DRAVOLIOApplicationWindow.Input.AttachNativeInput")
        End Sub

        Public Sub DetachNativeInput()
            InvokeOnUiThread(Sub() _input.DetachNativeInput(),
                             "DRAVOLIOApplicationWindow.Input.DetachNativeInput")
        End Sub

        ''' <summary>
        ''' Принудительно освобождает mouse capture внутри root input coordinator.
        ''' </summary>
        Public Sub ReleasePointerCapture()
            ' Maps to the coordinator's ForceReleaseAllCapture, which takes no arguments.
            InvokeOnUiThread(Sub() _input.ForceReleaseAllCapture(),
                             "DRAVOLIOApplicationWindow.Input.ReleasePointerCapture")
        End Sub

        ''' <summary>
        ''' Синхронизирует pointer state из текущей позиции курсора.
        ''' </summary>
        Public Sub SyncPointerFromCursor()
            ' The coordinator is always called with False; this public method gives no way to pass
            ' any other value.
            InvokeOnUiThread(Sub() _input.SyncMouseFromCursor(False),
                             "DRAVOLIOApplicationWindow.Input.SyncPointerFromCursor")
        End Sub

        ''' <summary>
        ''' Advanced internal compatibility hook for existing root/Application internals.
        ''' Public SDK code should use DRAVOLIOApplicationWindow.Input instead.
        ''' </summary>
        <Obsolete("AdvancedCoordinator is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Input for new SDK code.", True)>
        Friend ReadOnly Property AdvancedCoordinator As DRAVOLIOSkiaRootInputCoordinator
            Get
                ' Because the Obsolete attribute is marked as an error, any source that references
                ' this property fails to compile. The getter still checks disposal.
                ThrowIfDisposed()
                Return _input
            End Get
        End Property

        Private Sub InvokeOnUiThread(action As Action, diagnosticName As String)
            ' A Nothing action returns before the disposal check, so it is a silent no-op even
            ' after disposal.
            If action Is Nothing Then Return

            ThrowIfDisposed()

            ' The invoked flag tells apart "the host ran the delegate" from "the host declined".
            ' The failure variable carries an exception out of the UI-thread delegate to this
            ' thread.
            Dim invoked As Boolean = False
            Dim failure As Exception = Nothing

            Dim completed As Boolean = _rootHost.InvokeOnUiThreadCore(
                Sub()
                    invoked = True
                    Try
                        action()
                    Catch ex As Exception
                        failure = ex
                    End Try
                End Sub,
                diagnosticName)

            ' Failure is checked before completion, so an exception thrown inside the action is
            ' reported even when the host also reports the call as not completed.
            If failure IsNot Nothing Then
                Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Input public operation failed on the owning UI thread. See InnerException for the original misuse or runtime fault.", failure)
            End If

            ' The call must both be reported as completed by the host and have actually entered
            ' the delegate. Disposal is checked again first, so disposal that happened during the
            ' call surfaces as the owner's exception.
            If Not completed OrElse Not invoked Then
                ThrowIfDisposed()
                Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Input requires an active UI-thread host before input operations can be invoked.")
            End If
        End Sub

        Private Function InvokeOnUiThread(Of TResult)(func As Func(Of TResult), diagnosticName As String) As TResult
            ' As in the Sub overload, a Nothing func returns the default value of TResult without
            ' any disposal check.
            If func Is Nothing Then Return Nothing

            ThrowIfDisposed()

            Dim invoked As Boolean = False
            Dim failure As Exception = Nothing

            Dim result = _rootHost.InvokeOnUiThreadCore(Of TResult)(
                Function()
                    invoked = True
                    Try
                        Return func()
                    Catch ex As Exception
                        failure = ex
                        ' Returning the default here lets the captured failure be rethrown below,
                        ' rather than escaping inside the host's invoker.
                        Return Nothing
                    End Try
                End Function,
                Nothing,
                diagnosticName)

            If failure IsNot Nothing Then
                Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Input public query failed on the owning UI thread. See InnerException for the original misuse or runtime fault.", failure)
            End If

            ' This overload gets only a result from the host, not a completion flag, so whether
            ' the delegate ran rests on the invoked flag alone.
            If Not invoked Then
                ThrowIfDisposed()
                Throw New InvalidOperationException("DRAVOLIOApplicationWindow.Input requires an active UI-thread host before input operations can be invoked.")
            End If

            Return result
        End Function

        Private Sub ThrowIfDisposed()
            _throwIfDisposed()
        End Sub

        ''' <summary>
        ''' A subscriber that throws is routed to SwallowInputBoundary under this event's name, so
        ''' the exception does not propagate back into the coordinator. Because RaiseEvent calls
        ''' subscribers in order, subscribers after the one that threw are not called for that
        ''' event.
        ''' </summary>
        Private Sub Input_PointerMoved(clientX As Single, clientY As Single)
            Try
                RaiseEvent PointerMoved(clientX, clientY)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerMoved")
            End Try
        End Sub

        Private Sub Input_PointerDown(clientX As Single, clientY As Single, button As MouseButtons)
            Try
                RaiseEvent PointerDown(clientX, clientY, button)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerDown")
            End Try
        End Sub

        Private Sub Input_PointerUp(clientX As Single, clientY As Single, button As MouseButtons)
            Try
                RaiseEvent PointerUp(clientX, clientY, button)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerUp")
            End Try
        End Sub

        Private Sub Input_PointerWheel(clientX As Single, clientY As Single, delta As Integer)
            Try
                RaiseEvent PointerWheel(clientX, clientY, delta)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerWheel")
            End Try
        End Sub

        ''' <summary>
        ''' PointerLeft and HostFocusLost carry no arguments; they follow the same swallow-on-throw
        ''' rule as the pointer events.
        ''' </summary>
        Private Sub Input_PointerLeft()
            Try
                RaiseEvent PointerLeft()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.PointerLeft")
            End Try
        End Sub

        Private Sub Input_HostFocusLost()
            Try
                RaiseEvent HostFocusLost()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationWindow.Input.HostFocusLost")
            End Try
        End Sub

    End Class
End Namespace
