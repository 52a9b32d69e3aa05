' Hosts a borderless dialog whose whole surface is painted by a layered scene host. Each render
' calls DrawLayeredScene, which draws the panel shell chrome inside a margin, stores a measured
' shell result for hit testing, and fits the optional content layout into the shell's content
' rectangle in logical units. Mouse input is first checked against that stored result, so the form
' itself handles the close button and the header drag. All other input goes to composition
' routing, then to the scene host's raw handlers. Setters and size changes invalidate the
' composition layout before re-rendering, and one closing flag shuts off rendering and input
' routing once a close starts.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering

Namespace Application
''' <summary>
''' Modal-friendly foundation for shell-first selection dialogs.
''' It owns the DRAVOLIO app/scene host and draws the shell layer first
''' through <see cref="DRAVOLIOPanelShellDialogHost"/>.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Partial Friend Class DRAVOLIOPanelShellDialogForm

    Private ReadOnly _app As DRAVOLIOApplication
    Private ReadOnly _sceneHost As DRAVOLIOApplicationLayeredSceneHost

    Private _shellOptions As DRAVOLIOPanelShellDialogOptions
    Private _contentLayout As IMASLayoutNode

    ''' <summary>
    ''' Refreshed on every DrawLayeredScene pass and Nothing until the first render, so HitTestShell
    ''' reports None before then.
    ''' </summary>
    Private _lastShellResult As DRAVOLIOPanelShellResult

    ''' <summary>
    ''' Set only at the end of the constructor, so render requests made while the form is still
    ''' being configured are ignored.
    ''' </summary>
    Private _uiReady As Boolean

    ''' <summary>
    ''' Once CloseFromShell sets this, IsSceneHostUsable returns False, which stops rendering and
    ''' input routing.
    ''' </summary>
    Private _isClosingDialog As Boolean
    Private _isHostDisposed As Boolean

    Private _closeHover As Boolean
    Private _closePressed As Boolean

    Private _dragging As Boolean
    ''' <summary>
    ''' Distance in screen pixels from the form's top-left corner to the grab point; it stays
    ''' constant for the whole drag.
    ''' </summary>
    Private _dragOffsetScreen As Point

    ''' <summary>
    ''' Gap between the window edge and the shell in logical units; ResolveShellBoundsPx scales it
    ''' by DPI.
    ''' </summary>
    Private _shellMarginLogical As Single = 18.0F

    Friend Sub New()

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        KeyPreview = True
        DoubleBuffered = False
        BackColor = Color.Black

        ' Setting ClientSize raises OnSizeChanged before _sceneHost exists;
        ' InvalidateContentLayoutGeometry and SafeRenderLayeredWindow both return early in that
        ' state.
        ClientSize = New Size(760, 520)
        MinimumSize = New Size(420, 280)

        _shellOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog("DRAVOLIO")

        _app = DRAVOLIOApplication.Create()
        ' DrawLayeredScene is handed to the host as the draw callback it invokes when rendering.
        _sceneHost = _app.CreateLayeredSceneHost(
            Me,
            AddressOf DrawLayeredScene,
            2,
            1
        )

        _uiReady = True

    End Sub

    Friend Property ShellOptions As DRAVOLIOPanelShellDialogOptions
        Get
            Return _shellOptions
        End Get
        Set(value As DRAVOLIOPanelShellDialogOptions)
            ' Geometry is invalidated before rendering so that the next draw recomputes the
            ' content layout against the new shell.
            _shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(value)
            InvalidateContentLayoutGeometry()
            SafeRenderLayeredWindow()
        End Set
    End Property

    Friend Property ShellMarginLogical As Single
        Get
            Return _shellMarginLogical
        End Get
        Set(value As Single)
            ' NaN or infinite input falls back to the 18 default, and negative values clamp to 0,
            ' so -5 becomes 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then value = 18.0F
            _shellMarginLogical = Math.Max(0.0F, value)
            InvalidateContentLayoutGeometry()
            SafeRenderLayeredWindow()
        End Set
    End Property

    ''' <summary>
    ''' Passing Nothing leaves the shell drawn without content, because DrawLayeredScene applies
    ''' only a non-Nothing layout.
    ''' </summary>
    Friend Sub SetContentLayout(layout As IMASLayoutNode)
        _contentLayout = layout
        InvalidateContentLayoutGeometry()
        SafeRenderLayeredWindow()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        SafeRenderLayeredWindow()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        InvalidateContentLayoutGeometry()
        SafeRenderLayeredWindow()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If Not IsSceneHostUsable() OrElse e Is Nothing Then
            Return
        End If

        ' While dragging, the form moves so the grab point stays under the pointer, and hover and
        ' composition routing are skipped for the whole drag.
        If _dragging Then
            Dim screenPoint = PointToScreen(New Point(e.X, e.Y))
            ' Example: a grab at screen (500,300) with the form at (400,250) gives offset
            ' (100,50); a pointer at (620,330) then moves the form to (520,280).
            Location = New Point(screenPoint.X - _dragOffsetScreen.X,
                                screenPoint.Y - _dragOffsetScreen.Y)
            Return
        End If

        Dim pointPx = New SKPoint(CSng(e.X), CSng(e.Y))

        ' Hover is updated before routing, so the close button reacts even when composition
        ' consumes the move.
        UpdateCloseHover(pointPx)

        ' Composition routing gets the first chance, and the scene host's raw MouseMove sees the
        ' event only when that routing returns False.
        If Not _sceneHost.RouteCompositionPointerMove(pointPx) Then
            _sceneHost.MouseMove(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)

        ' During a drag, Capture keeps events arriving, so a leave here must not clear hover or
        ' pressed state.
        If Not IsSceneHostUsable() OrElse _dragging Then Return

        ' Taken before clearing so that a render happens only when the close button's look
        ' actually changes.
        Dim hadInteractiveState As Boolean =
            _closeHover OrElse
            _closePressed

        _closeHover = False
        _closePressed = False
        _sceneHost.RouteCompositionPointerLeave()
        _sceneHost.MouseLeave()

        If hadInteractiveState Then
            SafeRenderLayeredWindow()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

        Dim pointPx = New SKPoint(CSng(e.X), CSng(e.Y))
        ' Uses the shell result from the last render, so hit areas match what is on screen.
        Dim target = HitTestShell(pointPx)

        ' A left press on the close button only arms it; the close happens on release in
        ' OnMouseUp.
        If e.Button = MouseButtons.Left AndAlso
           target = DRAVOLIOPanelShellHitTarget.CloseButton Then
            _closePressed = True
            SafeRenderLayeredWindow()
            Return
        End If

        If e.Button = MouseButtons.Left AndAlso
           target = DRAVOLIOPanelShellHitTarget.Header Then
            _dragging = True
            Dim screen = PointToScreen(New Point(e.X, e.Y))
            ' The offset is measured from the form's outer Left and Top, matching the Location
            ' update in OnMouseMove.
            _dragOffsetScreen = New Point(screen.X - Left, screen.Y - Top)
            ' Capturing the mouse keeps move and up events arriving even when a fast drag carries
            ' the pointer outside the form.
            Capture = True
            Return
        End If

        If Not _sceneHost.RouteCompositionPointerDown(pointPx) Then
            _sceneHost.MouseDown(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

        Dim pointPx = New SKPoint(CSng(e.X), CSng(e.Y))

        ' Ending a drag consumes the release, so it is never routed to the content.
        If _dragging Then
            _dragging = False
            Capture = False
            Return
        End If

        If _closePressed Then
            ' The close needs the release to land on the close button as well; pressing and then
            ' moving away cancels it, and the release falls through to normal routing.
            Dim shouldClose = HitTestShell(pointPx) = DRAVOLIOPanelShellHitTarget.CloseButton
            _closePressed = False
            SafeRenderLayeredWindow()

            If shouldClose Then
                CloseFromShell()
                Return
            End If
        End If

        If Not _sceneHost.RouteCompositionPointerUp(pointPx) Then
            _sceneHost.MouseUp(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)

        If Not IsSceneHostUsable() OrElse e Is Nothing Then Return

        Dim pointPx = New SKPoint(CSng(e.X), CSng(e.Y))

        ' Composition receives the point and the wheel delta, and the raw MouseWheel runs only
        ' when that returns False.
        If Not _sceneHost.RouteCompositionPointerWheel(pointPx, e.Delta) Then
            _sceneHost.MouseWheel(e)
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        If e Is Nothing Then Return

        ' Escape is checked before IsSceneHostUsable, so it closes the dialog even when the host
        ' no longer takes input; KeyPreview lets the form see the key before child controls do.
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            CloseFromShell()
            Return
        End If

        ' Handled is set only when the scene host's KeyDown returns True.
        If IsSceneHostUsable() AndAlso _sceneHost.KeyDown(e) Then
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        MyBase.OnKeyUp(e)

        If e Is Nothing Then Return

        If IsSceneHostUsable() AndAlso _sceneHost.KeyUp(e) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shared close path for both the close button and Escape; overrides replace the Cancel result
    ''' and Close call, and CloseFromShell catches anything they throw.
    ''' </summary>
    Protected Overridable Sub OnShellCloseRequested()

        DialogResult = DialogResult.Cancel
        Close()

    End Sub

    Protected Overridable Function ResolveShellBoundsPx(width As Integer, height As Integer, dpi As Single) As SKRect
        ' The margin scales with DPI, with a floor of 0.75 on the factor; 18 at DPI 1.5 gives m =
        ' 27, so a 760x520 surface yields (27, 27, 733, 493).
        Dim m = Math.Max(0.0F, _shellMarginLogical * Math.Max(0.75F, dpi))
        ' Right and bottom never fall below m, so a surface narrower than 2m collapses to a
        ' zero-width rect instead of an inverted one.
        Return New SKRect(m, m, Math.Max(m, width - m), Math.Max(m, height - m))
    End Function

    Private Sub DrawLayeredScene(canvas As SKCanvas,
                                 width As Integer,
                                 height As Integer,
                                 context As DRAVOLIOApplicationLayeredSceneContext)

        If canvas Is Nothing OrElse context Is Nothing Then Return
        If width <= 0 OrElse height <= 0 Then Return

        ' Clearing to transparent on each pass means only the shell and content drawn below make
        ' up the frame.
        canvas.Clear(SKColors.Transparent)

        Dim dpi = Math.Max(0.75F, context.Dpi)
        Dim shellBounds = ResolveShellBoundsPx(width, height, dpi)
        Dim shellSpec = DRAVOLIOPanelShellDialogHost.CreateSpec(
            shellBounds,
            _shellOptions,
            _closeHover,
            _closePressed
        )

        ' The chrome draw returns the content rectangle that the layout step below uses.
        Dim shellResult = DRAVOLIOApplicationPanelShellChrome.Draw(
            canvas,
            context,
            shellSpec
        )

        ' The hit-test result is measured separately from the draw, using the same bounds, options
        ' and close-button state, and is kept for HitTestShell.
        _lastShellResult = DRAVOLIOPanelShellDialogHost.Measure(
            dpi,
            shellBounds,
            _shellOptions,
            _closeHover,
            _closePressed
        )

        ' Content is laid out only once the chrome reports a content area; ApplyCompositionLayout
        ' takes logical units, so the pixel rect is divided by DPI.
        If _contentLayout IsNot Nothing AndAlso
           shellResult IsNot Nothing AndAlso
           shellResult.HasContent Then
            _sceneHost.ApplyCompositionLayout(_contentLayout,
                                              ToLogicalRect(shellResult.ContentRectPx, dpi))
        End If
    End Sub

    Private Function HitTestShell(pointPx As SKPoint) As DRAVOLIOPanelShellHitTarget
        If _lastShellResult Is Nothing Then Return DRAVOLIOPanelShellHitTarget.None
        Return _lastShellResult.HitTest(pointPx)
    End Function

    Private Sub UpdateCloseHover(pointPx As SKPoint)
        Dim hover = HitTestShell(pointPx) = DRAVOLIOPanelShellHitTarget.CloseButton
        ' Renders only when hover flips, not on every mouse move.
        If hover = _closeHover Then Return

        _closeHover = hover
        SafeRenderLayeredWindow()
    End Sub

    Private Sub CloseFromShell()
        ' Guards against re-entry, for example Escape pressed again while Close is still running.
        If _isClosingDialog Then Return

        ' Set before the override runs, so IsSceneHostUsable turns False and no input or render
        ' reaches the host during closing.
        _isClosingDialog = True

        Try
            OnShellCloseRequested()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(
                ex,
                "DRAVOLIOPanelShellDialogForm.CloseFromShell"
            )
            ' If the overridable path throws, a plain Close is still attempted; both failures go
            ' to the exception silencer instead of propagating.
            Try
                Close()
            Catch closeEx As Exception
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(
                    closeEx,
                    "DRAVOLIOPanelShellDialogForm.CloseFallback"
                )
            End Try
        End Try

    End Sub

    Private Sub InvalidateContentLayoutGeometry()
        ' Unlike rendering, this checks neither _uiReady nor the closing flag and needs only a
        ' live scene host; failures are treated as diagnostic-only.
        If _sceneHost Is Nothing OrElse _sceneHost.IsDisposed Then Return

        Try
            _sceneHost.InvalidateCompositionLayout()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                Nothing,
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly
            )
        End Try
    End Sub

    Private Sub SafeRenderLayeredWindow()
        ' Every render request passes through here, so none reaches the host before construction
        ' finishes or after closing starts, and render exceptions are swallowed.
        If Not _uiReady OrElse Not IsSceneHostUsable() Then Return

        Try
            _sceneHost.Render()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                ex,
                "DRAVOLIOPanelShellDialogForm.SafeRenderLayeredWindow"
            )
        End Try
    End Sub

    Private Function IsSceneHostUsable() As Boolean
        ' A window handle is also required, so renders requested before the window exists are
        ' skipped; OnShown renders again once it does.
        Return Not _isClosingDialog AndAlso
               Not _isHostDisposed AndAlso
               _sceneHost IsNot Nothing AndAlso
               Not _sceneHost.IsDisposed AndAlso
               Not IsDisposed AndAlso
               IsHandleCreated
    End Function

    Private Shared Function ToLogicalRect(rectPx As SKRect, dpi As Single) As SKRect
        ' Non-positive or invalid DPI is treated as 1; pixel rect (27, 27, 733, 493) at DPI 1.5
        ' becomes (18, 18, about 488.7, about 328.7).
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
            dpi = 1.0F
        End If

        Return New SKRect(rectPx.Left / dpi,
                          rectPx.Top / dpi,
                          rectPx.Right / dpi,
                          rectPx.Bottom / dpi)
    End Function

End Class
End Namespace
