' Hosts a layered scene for a form and forwards rendering, layout and input to an inner host. The
' constructor wraps the caller's draw callback so that each draw pass receives a scene context
' built from the inner host's theme context and that pass's width and height. It also creates a
' presentation object wired back to layout invalidation. After disposal, setup and layout members
' throw, while input, routing and Render calls return False or do nothing, so late window events
' are dropped without exceptions. Dispose runs once and releases the presentation before the inner
' host.
Imports System
Imports System.Windows.Forms
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Application
    ''' <summary>Application-facing wrapper around layered scene hosting that exposes rendering and input forwarding while owning the presentation service.</summary>
    <ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationLayeredSceneHost
        Implements IDisposable

        '==================================================
        Private ReadOnly _inner As DRAVOLIOLayeredSceneHost
        ''' <summary>
        ''' Built after _inner and owned by this wrapper, which disposes it first in Dispose.
        ''' </summary>
        Private ReadOnly _presentation As DRAVOLIOApplicationLayeredScenePresentation

        ''' <summary>
        ''' Set at the start of Dispose and never cleared; every member checks it, either to throw
        ''' or to quietly skip work.
        ''' </summary>
        Private _disposed As Boolean

        '==================================================
        Friend Delegate Sub DrawSceneCallback(canvas As SKCanvas,
                                              width As Integer,
                                              height As Integer,
                                              context As DRAVOLIOApplicationLayeredSceneContext)

        '==================================================
        Friend Sub New(owner As Form,
                       drawScene As DrawSceneCallback,
                       renderPadding As Integer,
                       supersampleScale As Integer)

            ' Both arguments are checked before anything is constructed, so a failed constructor
            ' leaves nothing half-built to dispose.
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            If drawScene Is Nothing Then
                Throw New ArgumentNullException(NameOf(drawScene))
            End If

            _inner = New DRAVOLIOLayeredSceneHost(
                owner,
                Sub(canvas As SKCanvas, width As Integer, height As Integer, themeContext As DRAVOLIOThemeContext)
                    ' A fresh context is made for every draw pass, so the callback always sees the
                    ' size of the surface being drawn, not a cached one.
                    Dim sceneContext As New DRAVOLIOApplicationLayeredSceneContext(
                        themeContext,
                        width,
                        height)

                    drawScene(
                        canvas,
                        width,
                        height,
                        sceneContext)
                End Sub,
                renderPadding,
                supersampleScale)

            ' The presentation gets InvalidateCompositionLayout as a method reference, so it can
            ' ask for relayout through this wrapper; if it does so after disposal, that call
            ' throws ObjectDisposedException.
            _presentation = New DRAVOLIOApplicationLayeredScenePresentation(
                owner,
                AddressOf InvalidateCompositionLayout)

        End Sub

        '==================================================
        Friend ReadOnly Property Presentation As DRAVOLIOApplicationLayeredScenePresentation
            Get
                ThrowIfDisposed()
                Return _presentation
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                ' Returns 1.0 as a neutral scale once disposed, instead of reading from a released
                ' inner host.
                If _disposed OrElse _inner Is Nothing Then Return 1.0F
                Return _inner.Dpi
            End Get
        End Property

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        '==================================================
        Friend Sub Add(control As DRAVOLIOControlBase)

            ThrowIfDisposed()

            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            _inner.Add(control)

        End Sub

        Friend Sub FocusControl(control As DRAVOLIOControlBase)

            ThrowIfDisposed()

            ' A null control is silently ignored here, whereas Add throws for null.
            If control Is Nothing Then Return

            _inner.FocusControl(control)

        End Sub

        Friend Function BuildCompositionScrollKey(suffix As String) As String
            ThrowIfDisposed()
            Return _inner.BuildCompositionScrollKey(suffix)
        End Function

        Friend Function ApplyCompositionLayout(layout As IMASLayoutNode,
                                               viewportLogical As SKRect) As Boolean

            ThrowIfDisposed()
            Return _inner.ApplyCompositionLayout(layout, viewportLogical)

        End Function

        Friend Sub InvalidateCompositionLayout()
            ThrowIfDisposed()
            _inner.InvalidateCompositionLayout()
        End Sub

        Friend Function RouteCompositionPointerWheel(pointLogical As SKPoint,
                                                     delta As Integer) As Boolean

            ' False after disposal means the wheel input was not handled, so callers can fall back
            ' without catching an exception; the other routing methods follow the same rule.
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerWheel(pointLogical, delta)

        End Function

        Friend Function RouteCompositionPointerDown(pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerDown(pointLogical)
        End Function

        Friend Function RouteCompositionPointerMove(pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerMove(pointLogical)
        End Function

        Friend Function RouteCompositionPointerUp(pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerUp(pointLogical)
        End Function

        Friend Function RouteCompositionPointerLeave() As Boolean
            If _disposed Then Return False
            Return _inner.RouteCompositionPointerLeave()
        End Function

        Friend Sub MouseMove(e As MouseEventArgs)

            ' Mouse events are dropped after disposal or when no event args are given.
            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseMove(e)

        End Sub

        Friend Sub MouseLeave()

            If _disposed Then Return
            _inner.MouseLeave()

        End Sub

        Friend Sub MouseDown(e As MouseEventArgs)

            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseDown(e)

        End Sub

        Friend Sub MouseUp(e As MouseEventArgs)

            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseUp(e)

        End Sub

        Friend Sub MouseWheel(e As MouseEventArgs)

            If _disposed OrElse e Is Nothing Then Return
            _inner.MouseWheel(e)

        End Sub

        Friend Function KeyDown(e As KeyEventArgs) As Boolean

            ' Key handlers report False, meaning not handled, when disposed or when the args are
            ' null.
            If _disposed Then Return False
            If e Is Nothing Then Return False
            Return _inner.KeyDown(e)

        End Function

        Friend Function KeyUp(e As KeyEventArgs) As Boolean

            If _disposed Then Return False
            If e Is Nothing Then Return False
            Return _inner.KeyUp(e)

        End Function

        Friend Sub Render()

            ' A paint that arrives after disposal is a no-op rather than an error.
            If _disposed Then Return
            _inner.Render()

        End Sub

        '==================================================
        Private Sub ThrowIfDisposed()
            ' Shared guard for members whose use after disposal is treated as a caller error.
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationLayeredSceneHost))
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            ' The flag is set before any child is released, so a repeated or re-entrant Dispose
            ' returns at the first check and all forwarding stops at once.
            _disposed = True

            Try
                ' Both releases share one Try, so an exception from the presentation skips the
                ' inner host's Dispose; any exception is handed to the silencer as diagnostic-only
                ' and is not rethrown.
                If _presentation IsNot Nothing Then
                    _presentation.Dispose()
                End If

                If _inner IsNot Nothing Then
                    _inner.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                Nothing,
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(Dispose),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOApplicationLayeredSceneHost.vb",
                267)
            End Try
        End Sub

    End Class
End Namespace
