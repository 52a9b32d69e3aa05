' Keeps at most one main menu bar attached to the root host and keeps that bar and the input
' coordinator in step. Attach binds the bar to the theme host and to this coordinator's guarded
' invalidate wrapper, then registers the bar and its logical-rect callback with input. Detach
' undoes both steps, swallowing failures so the references are still cleared. On each frame the
' render method re-reads the logical rect, pushes it to the bar as layout placement, maps it to
' pixels and draws; after Dispose, Attach and render do nothing.
Imports System
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports SkiaSharp

Namespace Host
    Friend NotInheritable Class DRAVOLIOSkiaHostMainMenuBarCoordinator
        Implements IDisposable

        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _themeHost As Theming.ThemeHost
        Private ReadOnly _invalidate As Action

        Private _attachedMenuBar As DRAVOLIOMenuBar
        Private _getMenuBarLogicalRect As Func(Of SKRect)
        Private _disposed As Boolean

        Friend Sub New(input As DRAVOLIOSkiaRootInputCoordinator,
                       themeHost As Theming.ThemeHost,
                       invalidate As Action)
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            If themeHost Is Nothing Then Throw New ArgumentNullException(NameOf(themeHost))
            _input = input
            _themeHost = themeHost
            ' A missing invalidate callback becomes a no-op, so RequestInvalidate never needs a
            ' null check.
            _invalidate = If(invalidate, Sub() Return)
        End Sub

        Friend ReadOnly Property Current As DRAVOLIOMenuBar
            Get
                Return _attachedMenuBar
            End Get
        End Property

        Friend Sub Attach(menuBar As DRAVOLIOMenuBar, getMenuBarLogicalRect As Func(Of SKRect))
            If _disposed Then Return
            If menuBar Is Nothing Then Throw New ArgumentNullException(NameOf(menuBar))
            If getMenuBarLogicalRect Is Nothing Then Throw New ArgumentNullException(NameOf(getMenuBarLogicalRect))
            ' Re-attaching the same bar skips Detach and only refreshes the rect callback and
            ' bindings; a different bar is fully detached first.
            If _attachedMenuBar IsNot Nothing AndAlso Not ReferenceEquals(_attachedMenuBar, menuBar) Then Detach()

            _attachedMenuBar = menuBar
            _getMenuBarLogicalRect = getMenuBarLogicalRect
            _attachedMenuBar.Attach(_themeHost, AddressOf RequestInvalidate)
            _input.AttachMainMenuBar(_attachedMenuBar, _getMenuBarLogicalRect)
            RequestInvalidate()
        End Sub

        Friend Sub Detach()
            If _attachedMenuBar Is Nothing Then Return

            Dim old = _attachedMenuBar

            ' Input is unhooked before the bar detaches, so no input reaches a bar that is tearing
            ' down; each step has its own Try, so one failure does not skip the other or the reset
            ' below.
            Try
                _input.DetachMainMenuBar(old)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            Try
                old.Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try

            _attachedMenuBar = Nothing
            _getMenuBarLogicalRect = Nothing
            RequestInvalidate()
        End Sub

        Friend Sub RenderAttachedMainMenuBar(canvas As SKCanvas,
                                             ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                             logicalToPx As Func(Of SKRect, SKRect))
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing OrElse _attachedMenuBar Is Nothing OrElse _getMenuBarLogicalRect Is Nothing OrElse logicalToPx Is Nothing Then Return

            Try
                Dim logical = _getMenuBarLogicalRect.Invoke()
                ' Example: a callback returning a rect of height 0 stops here, so a collapsed bar
                ' gets neither placement nor drawing.
                If logical.IsEmpty OrElse logical.Width <= 0F OrElse logical.Height <= 0F Then Return

                ' Placement uses the logical rect; the pixel rect from logicalToPx is used only
                ' for drawing.
                _attachedMenuBar.SetLayoutPlacementInternal(logical, Nothing)
                Dim px = logicalToPx.Invoke(logical)
                If px.IsEmpty OrElse px.Width <= 0F OrElse px.Height <= 0F Then Return
                _attachedMenuBar.RenderInternal(canvas, ctx, px)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "RootHost.AttachedMainMenuBar.Render")
            End Try
        End Sub

        Private Sub RequestInvalidate()
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub
    End Class
End Namespace
