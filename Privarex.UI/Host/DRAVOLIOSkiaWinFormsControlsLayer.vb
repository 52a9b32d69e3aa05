' Adapts a ControlsLayer to a WinForms form that hosts an SKGLControl. The host form forwards
' mouse, keyboard, text and focus events here. Each entry point fetches the current theme context
' from the shared ThemeHost and passes it to the layer with the event, and a False return means
' the event was not handled or no context was available. Render first lets a
' DRAVOLIOWinFormsNativeControlSync bring real WinForms child controls in line with the logical
' tree, then draws the layer. When the layer reports a topology change, registered native controls
' that left the tree are pruned at once, and disposing the SKGLControl disposes this adapter.
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics

Namespace Host

    ''' <summary>
    ''' Shared WinForms/SkiaSharp adapter that wires a skin-owned <see cref="ControlsLayer"/> into a
    ''' <see cref="MASGLHostForm"/>. Routes skin-level input through the layer, and owns native
    ''' WinForms hosting (control-host registration, pruning, visibility/layout sync, focus teardown).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaWinFormsControlsLayer
        Implements IDisposable

        ''' <summary>
        ''' All four collaborators are required and checked for Nothing in the constructor; the
        ''' adapter subscribes to events on the surface and the layer but never disposes either of
        ''' them or the theme host.
        ''' </summary>
        Private ReadOnly _owner As Form
        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        Private ReadOnly _layer As ControlsLayer
        Private ReadOnly _nativeControlSync As DRAVOLIOWinFormsNativeControlSync
        ''' <summary>
        ''' Set at the very start of Dispose and checked by the render, input and event paths so
        ''' nothing reaches the layer or the sync after teardown.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(owner As Form, sk As SKGLControl, sharedHost As ThemeHost, controlsLayer As ControlsLayer)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If sharedHost Is Nothing Then Throw New ArgumentNullException(NameOf(sharedHost))
            If controlsLayer Is Nothing Then Throw New ArgumentNullException(NameOf(controlsLayer))

            _owner = owner
            _sk = sk
            _host = sharedHost
            _layer = controlsLayer
            ' The SKGLControl doubles as the host surface: its client size feeds each provider's
            ' layout signature, and it is the control passed to providers when they lay out their
            ' native controls.
            _nativeControlSync = New DRAVOLIOWinFormsNativeControlSync(_owner, _sk)

            ' Disposing the surface disposes this adapter, so the layer and native children are
            ' not driven after the GL surface is gone.
            AddHandler _sk.Disposed, AddressOf OnSkDisposed
            ' Lets layer mutations prune stale native children immediately instead of waiting for
            ' the next rendered frame.
            AddHandler _layer.NativeControlTopologyChanged, AddressOf OnControlsLayerNativeControlTopologyChanged
        End Sub

        Friend ReadOnly Property Layer As ControlsLayer
            Get
                Return _layer
            End Get
        End Property

        Friend ReadOnly Property HasPointerCaptureInternal As Boolean
            Get
                If _disposed OrElse _layer Is Nothing Then Return False
                Return _layer.HasPointerCaptureInternal
            End Get
        End Property

        ''' <summary>
        ''' Unlike the input entry points, a missing context does not short-circuit here; the layer
        ''' receives whatever TryGetContext returned, including Nothing when the lookup failed.
        ''' </summary>
        Friend Function CancelPointerCaptureInternal() As Boolean
            If _disposed OrElse _layer Is Nothing Then Return False
            Dim ctx = TryGetContext()
            Return _layer.CancelPointerCapture(ctx)
        End Function

        ' -----------------------------------------------------------------
        ' Rendering
        ' -----------------------------------------------------------------

        Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
            ' Any missing piece skips the whole frame, including native-control synchronization.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return

            ' Browser-style registration happens during normal render/layout synchronization.
            ' Native child controls stay in owner.Controls the whole time the host form is alive; Visible/Enabled
            ' are synchronized from the current logical visibility/enabled state without immediate destruction.
            EnsureNativeControlRegistrationAndLayout(ctx)
            ' Native controls are registered and laid out before drawing, so their positions match
            ' the frame the layer paints.
            _layer.Render(canvas, ctx)
        End Sub

        Private Sub EnsureNativeControlRegistrationAndLayout(ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return

            ' Fast path: with nothing registered and the layer reporting that it cannot hold
            ' native hosts, the tree walk is skipped. Once any control is registered the full sync
            ' runs every frame, which is also what unregisters controls later; when the last one
            ' leaves, the fast path applies again.
            If Not _nativeControlSync.HasRegisteredNativeControls AndAlso Not _layer.MayContainWinFormsNativeControlHostsInternal() Then
                DRAVOLIOFrameDiagnostics.RecordNativeControlSyncSkipped()
                Return
            End If

            ' The layer's current roots are passed explicitly; SyncRoots registers, shows or
            ' hides, and lays out native controls, then removes those no longer reachable from
            ' these roots.
            Dim roots = _layer.GetSnapshot()
            _nativeControlSync.SyncRoots(roots, ctx)
            DRAVOLIOFrameDiagnostics.RecordNativeControlSyncExecuted()
        End Sub

        ' -----------------------------------------------------------------
        ' Input entry points (called by MASGLHostForm)
        ' -----------------------------------------------------------------

        Friend Function ProcessMouseLeave() As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseLeave(ctx)
        End Function

        ''' <summary>
        ''' Integer pixel coordinates become SKPoint floats with no scaling, so the layer gets the
        ''' same units the host form reported.
        ''' </summary>
        Friend Function ProcessMouseMove(xPx As Integer, yPx As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseMove(ctx, New SKPoint(CSng(xPx), CSng(yPx)))
        End Function

        ''' <summary>
        ''' The WinForms button value is passed through as a plain Integer without any mapping.
        ''' </summary>
        Friend Function ProcessMouseDown(xPx As Integer, yPx As Integer, buttonWinForms As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseDown(ctx, New SKPoint(CSng(xPx), CSng(yPx)), buttonWinForms)
        End Function

        Friend Function ProcessMouseUp(xPx As Integer, yPx As Integer, buttonWinForms As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseUp(ctx, New SKPoint(CSng(xPx), CSng(yPx)), buttonWinForms)
        End Function

        Friend Function ProcessMouseWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.MouseWheel(ctx, New SKPoint(CSng(xPx), CSng(yPx)), delta)
        End Function

        Friend Function ProcessKeyDown(keyCode As Keys) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.KeyDown(ctx, keyCode)
        End Function

        Friend Function ProcessKeyUp(keyCode As Keys) As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.KeyUp(ctx, keyCode)
        End Function

        Friend Function ProcessTextInput(text As String) As Boolean
            If _disposed Then Return False
            ' Nothing or empty text is reported as unhandled without looking up a context.
            If String.IsNullOrEmpty(text) Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _layer.TextInput(ctx, text)
        End Function

        ''' <summary>
        ''' WinForms-specific focus teardown. Deactivates the routed focused control, restores host focus
        ''' to the enclosing SKGLControl, clears WinForms ActiveControl, and dismisses menu light-dismiss.
        ''' </summary>
        Friend Function ProcessHostLostFocus() As Boolean
            If _disposed Then Return False
            Dim ctx = TryGetContext()
            If ctx Is Nothing Then Return False

            ' The layer call has no result to check, so lost focus reports True whenever a context
            ' exists.
            _layer.HostLostFocus(ctx)
            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing instead of throwing when the lookup fails; every input entry point then
        ''' treats the event as unhandled rather than letting an exception escape into WinForms
        ''' message handling.
        ''' </summary>
        Private Function TryGetContext() As DRAVOLIOThemeContext
            If _disposed Then Return Nothing
            Try
                Return _host.TryGetContext()
            Catch ex As Exception
                ' 3.11 hard-cut: context lookup during native input translation must never break WinForms messaging.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "TryGetContext",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOSkiaWinFormsControlsLayer.vb",
                                                          219)
                Return Nothing
            End Try
        End Function

        Private Sub OnControlsLayerNativeControlTopologyChanged(sender As Object, e As EventArgs)
            PruneNativeControlsAfterLayerMutation()
        End Sub

        Private Sub PruneNativeControlsAfterLayerMutation()
            If _disposed Then Return
            ' Pruning is needed only when this adapter has put native controls into the form;
            ' otherwise a topology change has nothing to remove.
            If _nativeControlSync Is Nothing OrElse Not _nativeControlSync.HasRegisteredNativeControls Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            If _layer Is Nothing Then Return

            Try
                ' PruneToRoots only removes controls: it neither writes Visible/Enabled nor calls
                ' provider layout, so it is cheap enough to run on every mutation event.
                _nativeControlSync.PruneToRoots(_layer.GetSnapshot())
            Catch ex As Exception
                ' 3.11 hard-cut: native cleanup during layer mutation must never corrupt UI bookkeeping.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, "DRAVOLIOSkiaWinFormsControlsLayer.NativeControlPruneAfterMutation",
                                                          "PruneNativeControlsAfterLayerMutation",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOSkiaWinFormsControlsLayer.vb",
                                                          237)
            End Try
        End Sub


        Private Sub OnSkDisposed(sender As Object, e As EventArgs)
            ' Dispose ignores repeated calls, so both this event and an explicit Dispose may
            ' arrive in either order.
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before any teardown step so re-entrant and later calls return immediately.
            _disposed = True

            Try
                ' Each detach and the sync disposal sit in separate Try blocks, so one failure
                ' does not skip the remaining steps.
                RemoveHandler _layer.NativeControlTopologyChanged, AddressOf OnControlsLayerNativeControlTopologyChanged
            Catch ex As Exception
                ' 3.11 hard-cut: native-control event handler detach during teardown must not prevent disposal.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOSkiaWinFormsControlsLayer.vb",
                                                          258)
            End Try

            Try
                RemoveHandler _sk.Disposed, AddressOf OnSkDisposed
            Catch ex As Exception
                ' 3.11 hard-cut: SKGLControl handler detach is best-effort; cleanup continues.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOSkiaWinFormsControlsLayer.vb",
                                                          264)
            End Try

            Try
                ' Removes every native control the sync registered from the owner form; the layer
                ' and theme host are left to their owners.
                _nativeControlSync.Dispose()
            Catch ex As Exception
                ' 3.11 hard-cut: native control sync cleanup during teardown is best-effort.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOSkiaWinFormsControlsLayer.vb",
                                                          270)
            End Try
        End Sub

    End Class

End Namespace
