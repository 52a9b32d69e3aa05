' Routes an SKGLControl's paint, resize and preview-key events to a host runtime and a render
' coordinator for the lifetime of one host. The constructor subscribes to the events at once; if
' subscribing throws, it disposes itself and rethrows. Setup is meant to run after construction:
' it forces a runtime rebuild and requests a repaint, and it does nothing once the coordinator is
' set up or disposed. Dispose raises the disposed flag before unsubscribing, so any handler that
' still fires returns without touching the runtime or renderer.
Imports System.Windows.Forms
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Diagnostics

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaHostLifecycleCoordinator
        Implements IDisposable

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _runtime As DRAVOLIOSkiaHostRuntime
        Private ReadOnly _render As DRAVOLIOSkiaHostRenderCoordinator
        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' Set only after the rebuild and the invalidate both succeed, so a Setup call that throws
        ''' can be retried.
        ''' </summary>
        Private _isSetup As Boolean
        Private _disposed As Boolean
        ''' <summary>
        ''' Keeps attach and detach from running twice; Dispose and the constructor rollback both
        ''' rely on it.
        ''' </summary>
        Private _eventsAttached As Boolean

        Friend Sub New(
            sk As SKGLControl,
            runtime As DRAVOLIOSkiaHostRuntime,
            render As DRAVOLIOSkiaHostRenderCoordinator,
            invalidate As Action)

            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If render Is Nothing Then Throw New ArgumentNullException(NameOf(render))

            _sk = sk
            _runtime = runtime
            _render = render
            ' A missing invalidate callback becomes a no-op, so Setup can invoke it without a null
            ' check.
            _invalidate = If(invalidate, Sub()
                                         End Sub)

            Try
                AttachHostEvents()
            Catch
                Try
                    ' Rolls back a failed subscription; any error from this cleanup is swallowed
                    ' so it cannot hide the original failure.
                    Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        "HostLifecycle.Ctor.Rollback",
                        ".ctor")
                End Try
                ' Rethrows the exception from AttachHostEvents, not one from the rollback.
                Throw
            End Try
        End Sub

        Friend Sub Setup()
            If _disposed OrElse _isSetup Then Return

            ' Runs the rebuild before the invalidate so the repaint it requests works on rebuilt
            ' runtime state.
            _runtime.RebuildIfNeeded(True)
            _invalidate.Invoke()
            _isSetup = True
        End Sub

        Private Sub AttachHostEvents()
            If _eventsAttached Then Return

            AddHandler _sk.PaintSurface, AddressOf Sk_PaintSurface
            AddHandler _sk.Resize, AddressOf Sk_Resize
            AddHandler _sk.PreviewKeyDown, AddressOf Sk_PreviewKeyDown
            _eventsAttached = True
        End Sub

        Private Sub DetachHostEvents()
            If Not _eventsAttached Then Return

            ' Each removal has its own Try, so a failure on one event still lets the others be
            ' removed and the flag be cleared.
            Try
                RemoveHandler _sk.PaintSurface, AddressOf Sk_PaintSurface
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "HostLifecycle.DetachPaintSurface",
                    NameOf(DetachHostEvents))
            End Try

            Try
                RemoveHandler _sk.Resize, AddressOf Sk_Resize
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "HostLifecycle.DetachResize",
                    NameOf(DetachHostEvents))
            End Try

            Try
                RemoveHandler _sk.PreviewKeyDown, AddressOf Sk_PreviewKeyDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "HostLifecycle.DetachPreviewKeyDown",
                    NameOf(DetachHostEvents))
            End Try

            _eventsAttached = False
        End Sub

        Private Sub Sk_PaintSurface(sender As Object, e As SKPaintGLSurfaceEventArgs)
            If _disposed Then Return

            ' Started and completed are paired through Finally, so the runtime is told a paint
            ' ended even when rendering throws.
            _runtime.NotifyPaintStarted()
            Try
                _render.OnPaintSurface(e)
            Finally
                _runtime.NotifyPaintCompleted()
            End Try
        End Sub

        Private Sub Sk_Resize(sender As Object, e As EventArgs)
            If _disposed Then Return
            _runtime.OnResize()
        End Sub

        Private Sub Sk_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
            ' Setting IsInputKey makes WinForms pass these keys to the control as ordinary key
            ' input instead of using them for dialog handling such as Tab focus moves; any other
            ' key keeps its default handling.
            If _disposed OrElse e Is Nothing Then Return
            Select Case e.KeyCode
                Case Keys.Tab,
                     Keys.Enter,
                     Keys.Space,
                     Keys.Up,
                     Keys.Down,
                     Keys.Left,
                     Keys.Right,
                     Keys.Home,
                     Keys.End,
                     Keys.PageUp,
                     Keys.PageDown,
                     Keys.Escape
                    e.IsInputKey = True
            End Select
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before detaching, so events raised during teardown already see the control as
            ' disposed.
            _disposed = True
            Try
                DetachHostEvents()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "HostLifecycle.Dispose",
                    NameOf(Dispose))
            End Try
        End Sub

    End Class

End Namespace
