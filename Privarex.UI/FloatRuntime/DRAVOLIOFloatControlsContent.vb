' Adapts a ControlsLayer of themed controls into floating content that a float session can render
' and route input to. Each render converts the float's pixel bounds to logical units and pushes
' them to the root controls before the layer draws. Pointer events go first to a scrollable
' panel-shell child, then to the panel shell's header drag and close button, and only then to the
' layer's surface handlers. The caller attaches and detaches the session, while drag and
' close-button state live here and are cleared on detach or dispose. Invalidation requests from
' the layer and from this class are forwarded to the supplied callback, which is not called after
' disposal.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Controls
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatControlsContent
    Implements IMASFloatContent,
               IMASFloatInputPolicy,
               IMASFloatRenderableContent,
               IMASFloatRoutedInputContent,
               IMASFloatPointerMoveChangeAwareContent,
               IDisposable

    Private ReadOnly _layer As ControlsLayer
    Private ReadOnly _name As String
    Private ReadOnly _invalidate As Action
    Private ReadOnly _themeHost As ThemeHost
    ''' <summary>
    ''' Tracks an in-progress header drag, from a left press on the header until the next pointer
    ''' release; cancelled on detach and dispose.
    ''' </summary>
    Private ReadOnly _panelShellDrag As New DRAVOLIOPanelShellDragController()
    ''' <summary>
    ''' Nothing until AttachSession; dragging and the close fallback both need it.
    ''' </summary>
    Private _session As IMASFloatSession
    ''' <summary>
    ''' True only between a left press on an enabled close button and the matching release, and only
    ''' while the pointer stays over the button.
    ''' </summary>
    Private _panelShellClosePressed As Boolean
    Private _panelShellCloseHovered As Boolean
    ''' <summary>
    ''' Set once by Dispose; most public entry points then return early or return False.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' A Nothing name becomes an empty string and a Nothing invalidate callback is allowed
    ''' (RequestInvalidate skips it); only the theme host is required.
    ''' </summary>
    Friend Sub New(name As String, themeHost As ThemeHost, invalidate As Action)
        If themeHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(themeHost))
        End If

        _name = If(name, String.Empty)
        _themeHost = themeHost
        _invalidate = invalidate

        ' The layer repaints through RequestInvalidate rather than the raw callback, so its
        ' requests also respect the disposed flag and exception swallowing.
        _layer = New ControlsLayer(AddressOf RequestInvalidate)
        _layer.SetHost(_themeHost)
    End Sub

    Friend ReadOnly Property Layer As ControlsLayer
        Get
            Return _layer
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IMASFloatContent.Name
        Get
            Return _name
        End Get
    End Property

    Friend ReadOnly Property Session As IMASFloatSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>
    ''' The input policy flags are plain settable values; this class never reads them itself.
    ''' </summary>
    Public Property AcceptsPointerInput As Boolean = True Implements IMASFloatInputPolicy.AcceptsPointerInput
    Public Property AcceptsKeyboardInput As Boolean = True Implements IMASFloatInputPolicy.AcceptsKeyboardInput
    Public Property AcceptsTextInput As Boolean = False Implements IMASFloatInputPolicy.AcceptsTextInput
    Public Property CloseOnOutsidePointer As Boolean = True Implements IMASFloatInputPolicy.CloseOnOutsidePointer
    Public Property SwallowOutsidePointer As Boolean = True Implements IMASFloatInputPolicy.SwallowOutsidePointer
    Public Property CloseOnEscape As Boolean = True Implements IMASFloatInputPolicy.CloseOnEscape

    ''' <summary>
    ''' Ignored after disposal, and the null check only runs when not disposed.
    ''' </summary>
    Friend Sub Add(root As DRAVOLIOControlBase)
        If _disposed Then
            Return
        End If
        If root Is Nothing Then
            Throw New ArgumentNullException(NameOf(root))
        End If
        _layer.Add(root)
    End Sub

    ''' <summary>
    ''' Replaces any earlier session without detaching it first.
    ''' </summary>
    Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
        If _disposed Then
            Return
        End If
        If session Is Nothing Then
            Throw New ArgumentNullException(NameOf(session))
        End If
        _session = session
    End Sub

    ''' <summary>
    ''' Also works after disposal. Close and scroll interaction are reset while the hosted child is
    ''' still reachable, then the session is dropped and any drag is cancelled.
    ''' </summary>
    Public Sub DetachSession() Implements IMASFloatContent.DetachSession
        ResetPanelShellCloseInteraction()
        _session = Nothing
        _panelShellDrag.Cancel()
    End Sub

    ''' <summary>
    ''' Root bounds are refreshed on every render so controls always lay out to the float's current
    ''' size.
    ''' </summary>
    Public Sub RenderFloat(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        UpdateRootBoundsLogical(ctx, boundsPx)
        _layer.Render(canvas, ctx)
    End Sub

    ''' <summary>
    ''' The whole bounds rectangle counts as a hit, whatever the controls inside cover.
    ''' </summary>
    Public Function HitTestFloat(ctx As DRAVOLIOThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        Return boundsPx.Contains(ptPx.X, ptPx.Y)
    End Function

    Public Sub PointerMoveFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
        If PointerMoveFloatVisualChanged(ctx, ptPx) Then
            RequestInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Order matters: a scrollable child first, then an active drag, then close-button hover, and
    ''' the layer last. While the pointer is over or pressing the close button, the layer gets no
    ''' move, so controls beneath it keep no hover. Returns whether anything visual changed.
    ''' </summary>
    Public Function PointerMoveFloatVisualChanged(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean _
        Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        If TryRoutePanelShellScrollablePointerMove(ctx, ptPx) Then
            Return True
        End If

        If _panelShellDrag.IsDragging Then
            ' During a drag the close button's pressed state is dropped, but its hover still
            ' tracks the pointer.
            SetPanelShellCloseInteractionAtPoint(ptPx, keepPressed:=False)
            ' New float bounds come from the pointer and the session's available area, which is
            ' empty when there is no session or reading it throws.
            Dim resolvedBoundsPx As SKRect = _panelShellDrag.DragTo(ptPx, ResolveAvailableBoundsPx())
            If _session IsNot Nothing Then
                ' The outcome of TrySetBoundsPx is ignored, and the move is still reported as a
                ' visual change.
                _session.TrySetBoundsPx(resolvedBoundsPx)
            End If

            Return True
        End If

        ' A press survives only while the pointer stays on the button. Press, move off and the
        ' flag drops to False. Moving back shows hover only, because the flag is already False.
        ' The later release then goes to the layer instead of closing.
        Dim closeInteractionChanged As Boolean = SetPanelShellCloseInteractionAtPoint(ptPx, _panelShellClosePressed)
        If _panelShellCloseHovered OrElse _panelShellClosePressed Then
            Return closeInteractionChanged
        End If

        Dim layerChanged As Boolean = _layer.MouseMoveSurface(ctx, ptPx)
        Return closeInteractionChanged OrElse layerChanged
    End Function

    ''' <summary>
    ''' After the disposed and context checks, a press always counts as handled. The layer's own
    ''' result is not consulted.
    ''' </summary>
    Public Function PointerDownFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
        If _disposed Then
            Return False
        End If
        If ctx Is Nothing Then
            Return False
        End If

        If TryRoutePanelShellScrollablePointerDown(ctx, ptPx, button) Then
            Return True
        End If

        If TryRoutePanelShellPointerDown(ptPx, button) Then
            Return True
        End If

        ' The MouseButtons flag value is passed to the layer as a plain integer.
        _layer.MouseDownSurface(ctx, ptPx, CInt(button))
        Return True
    End Function

    ''' <summary>
    ''' A release first ends a drag, then completes a pending close press, and otherwise goes to the
    ''' layer. The first two never reach the layer.
    ''' </summary>
    Public Function PointerUpFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        If TryRoutePanelShellScrollablePointerUp(ctx, ptPx, button) Then
            Return True
        End If

        ' Ending a drag triggers a repaint so the float is drawn at its final bounds.
        If _panelShellDrag.IsDragging Then
            _panelShellDrag.EndDrag()
            RequestInvalidate()
            Return True
        End If

        If _panelShellClosePressed Then
            Return CompletePanelShellCloseButtonPress(ptPx)
        End If

        _layer.MouseUpSurface(ctx, ptPx, CInt(button))
        Return True
    End Function

    Public Function PointerWheelFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
        If _disposed Then
            Return False
        End If
        If ctx Is Nothing Then
            Return False
        End If

        ' Wheel input only reaches the layer when no scrollable child consumes it, and it is then
        ' reported as handled.
        If TryRoutePanelShellScrollableWheel(ctx, ptPx, delta) Then
            Return True
        End If

        _layer.MouseWheelSurface(ctx, ptPx, delta)
        Return True
    End Function

    Public Function KeyDownFloat(ctx As DRAVOLIOThemeContext, keyCode As Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        ' Unlike pointer input, key handling returns the layer's own result, so unhandled keys can
        ' fall through to the caller.
        Return _layer.KeyDown(ctx, keyCode)
    End Function

    Public Function KeyUpFloat(ctx As DRAVOLIOThemeContext, keyCode As Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        Return _layer.KeyUp(ctx, keyCode)
    End Function

    Public Function TextInputFloat(ctx As DRAVOLIOThemeContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        ' Nothing or empty text is rejected before reaching the layer.
        If String.IsNullOrEmpty(text) Then
            Return False
        End If

        Return _layer.TextInput(ctx, text)
    End Function

    Public Function Win32ImeMessageFloat(ctx As DRAVOLIOThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) _
        As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
        If _disposed Then
            Return False
        End If

        If ctx Is Nothing Then
            Return False
        End If

        Return _layer.Win32ImeMessage(ctx, hwnd, message, wParam, lParam)
    End Function

    ''' <summary>
    ''' Handles only left presses with a session and a hosted child that has a last layout result.
    ''' The close button (when enabled) takes priority over the header. A drag starts only on the
    ''' header, when dragging is enabled and the session reports its current bounds.
    ''' </summary>
    Private Function TryRoutePanelShellPointerDown(ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean
        If button <> Windows.Forms.MouseButtons.Left Then
            Return False
        End If

        If _session Is Nothing Then
            Return False
        End If

        Dim hostedContent As IMASPanelShellHostedContent = Nothing
        If Not TryGetPanelShellHostedContent(hostedContent) OrElse hostedContent Is Nothing Then
            Return False
        End If

        Dim panelResult As DRAVOLIOPanelShellResult = hostedContent.LastPanelShellResult
        If panelResult Is Nothing Then
            Return False
        End If

        Dim hitTarget As DRAVOLIOPanelShellHitTarget = panelResult.HitTest(ptPx)
        If hitTarget = DRAVOLIOPanelShellHitTarget.CloseButton AndAlso hostedContent.PanelShellCloseEnabled Then
            ' Marks the press so the matching release decides whether it was a click; nothing
            ' closes yet.
            _panelShellClosePressed = True
            hostedContent.SetPanelShellCloseButtonInteraction(isHover:=True, isPressed:=True)
            RequestInvalidate()
            Return True
        End If

        If hitTarget <> DRAVOLIOPanelShellHitTarget.Header Then
            Return False
        End If

        If Not hostedContent.PanelShellDragEnabled Then
            Return False
        End If

        ' Hover and any scroll interaction are cleared before a drag begins, so stale visuals
        ' don't persist during it.
        ResetPanelShellCloseInteraction()
        Dim currentBoundsPx As SKRect = SKRect.Empty
        If Not _session.TryGetBoundsPx(currentBoundsPx) Then
            Return False
        End If

        ' Whether the press is consumed depends on BeginDrag's result.
        Return _panelShellDrag.BeginDrag(ptPx, panelResult, currentBoundsPx, button)
    End Function

    ''' <summary>
    ''' Recomputes close-button hover and pressed state for a point and returns whether either
    ''' changed. Example: neither was set and the point is now over the button with keepPressed
    ''' False. That gives hovered True, pressed False and changed True.
    ''' </summary>
    Private Function SetPanelShellCloseInteractionAtPoint(ptPx As SKPoint, keepPressed As Boolean) As Boolean
        Dim hostedContent As IMASPanelShellHostedContent = Nothing
        ' With no hosted child there is nothing to notify; the flags are simply cleared and the
        ' result says whether any were set.
        If Not TryGetPanelShellHostedContent(hostedContent) OrElse hostedContent Is Nothing Then
            Dim hadInteraction As Boolean = _panelShellCloseHovered OrElse _panelShellClosePressed
            _panelShellCloseHovered = False
            _panelShellClosePressed = False
            Return hadInteraction
        End If

        Dim panelResult As DRAVOLIOPanelShellResult = hostedContent.LastPanelShellResult
        ' A missing layout result or a disabled close button forces the button visuals off.
        If panelResult Is Nothing OrElse Not hostedContent.PanelShellCloseEnabled Then
            Dim hadInteraction As Boolean = _panelShellCloseHovered OrElse _panelShellClosePressed
            hostedContent.SetPanelShellCloseButtonInteraction(isHover:=False, isPressed:=False)
            _panelShellCloseHovered = False
            _panelShellClosePressed = False
            Return hadInteraction
        End If

        Dim isHovered As Boolean = panelResult.HitTest(ptPx) = DRAVOLIOPanelShellHitTarget.CloseButton
        Dim isPressed As Boolean = keepPressed AndAlso _panelShellClosePressed AndAlso isHovered
        Dim changed As Boolean = _panelShellCloseHovered <> isHovered OrElse _panelShellClosePressed <> isPressed
        _panelShellCloseHovered = isHovered
        _panelShellClosePressed = isPressed
        ' The hosted content is updated on every call, even when nothing changed.
        hostedContent.SetPanelShellCloseButtonInteraction(isHover:=isHovered, isPressed:=isPressed)
        Return changed
    End Function

    ''' <summary>
    ''' A release counts as a click only when it lands on a still-enabled close button. The hosted
    ''' content gets the first chance to close through RequestPanelShellClose. If it returns False,
    ''' the session is cancelled instead. The release is reported as handled in every case.
    ''' </summary>
    Private Function CompletePanelShellCloseButtonPress(ptPx As SKPoint) As Boolean
        Dim hostedContent As IMASPanelShellHostedContent = Nothing
        ' If the hosted child has gone, the pending press is dropped and the release is consumed
        ' without closing.
        If Not TryGetPanelShellHostedContent(hostedContent) OrElse hostedContent Is Nothing Then
            _panelShellClosePressed = False
            Return True
        End If

        Dim isClickRelease As Boolean = False
        Dim panelResult As DRAVOLIOPanelShellResult = hostedContent.LastPanelShellResult
        If panelResult IsNot Nothing AndAlso hostedContent.PanelShellCloseEnabled Then
            isClickRelease = panelResult.HitTest(ptPx) = DRAVOLIOPanelShellHitTarget.CloseButton
        End If

        _panelShellClosePressed = False
        ' Releasing over the button leaves it hovered; releasing elsewhere clears it.
        hostedContent.SetPanelShellCloseButtonInteraction(isHover:=isClickRelease, isPressed:=False)
        RequestInvalidate()
        If Not isClickRelease Then
            Return True
        End If

        If hostedContent.RequestPanelShellClose() Then
            Return True
        End If

        If _session IsNot Nothing Then
            Try
                _session.Cancel()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(CompletePanelShellCloseButtonPress))
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clears close flags and visuals and cancels any scroll interaction. Used on detach, dispose
    ''' and when a header drag starts.
    ''' </summary>
    Private Sub ResetPanelShellCloseInteraction()
        _panelShellClosePressed = False
        _panelShellCloseHovered = False

        Dim scrollableContent As IMASPanelShellScrollableHostedContent = Nothing
        If TryGetPanelShellScrollableHostedContent(scrollableContent) AndAlso scrollableContent IsNot Nothing Then
            scrollableContent.CancelPanelShellScrollInteraction()
        End If

        Dim hostedContent As IMASPanelShellHostedContent = Nothing
        If TryGetPanelShellHostedContent(hostedContent) AndAlso hostedContent IsNot Nothing Then
            hostedContent.SetPanelShellCloseButtonInteraction(isHover:=False, isPressed:=False)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when there is no scrollable child, so the caller falls through to the shell
    ''' and layer handling.
    ''' </summary>
    Private Function TryRoutePanelShellScrollablePointerMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        Dim scrollableContent As IMASPanelShellScrollableHostedContent = Nothing
        If Not TryGetPanelShellScrollableHostedContent(scrollableContent) OrElse scrollableContent Is Nothing Then
            Return False
        End If

        Return scrollableContent.TryHandlePanelShellScrollPointerMove(ctx, ptPx)
    End Function

    Private Function TryRoutePanelShellScrollablePointerDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean
        Dim scrollableContent As IMASPanelShellScrollableHostedContent = Nothing
        If Not TryGetPanelShellScrollableHostedContent(scrollableContent) OrElse scrollableContent Is Nothing Then
            Return False
        End If

        Return scrollableContent.TryHandlePanelShellScrollPointerDown(ctx, ptPx, button)
    End Function

    Private Function TryRoutePanelShellScrollablePointerUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Windows.Forms.MouseButtons) As Boolean
        Dim scrollableContent As IMASPanelShellScrollableHostedContent = Nothing
        If Not TryGetPanelShellScrollableHostedContent(scrollableContent) OrElse scrollableContent Is Nothing Then
            Return False
        End If

        Return scrollableContent.TryHandlePanelShellScrollPointerUp(ctx, ptPx, button)
    End Function

    Private Function TryRoutePanelShellScrollableWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
        Dim scrollableContent As IMASPanelShellScrollableHostedContent = Nothing
        If Not TryGetPanelShellScrollableHostedContent(scrollableContent) OrElse scrollableContent Is Nothing Then
            Return False
        End If

        Return scrollableContent.TryHandlePanelShellScrollWheel(ctx, ptPx, delta)
    End Function

    ''' <summary>
    ''' Picks the first non-Nothing child in the layer snapshot that implements the interface; later
    ''' matches are ignored. The snapshot is taken on each call, so the lookup always reflects the
    ''' current children.
    ''' </summary>
    Private Function TryGetPanelShellScrollableHostedContent(ByRef scrollable As IMASPanelShellScrollableHostedContent) As Boolean
        scrollable = Nothing
        Dim children() As DRAVOLIOControlBase = _layer.GetSnapshot()
        For i As Integer = 0 To children.Length - 1
            Dim child As DRAVOLIOControlBase = children(i)
            If child Is Nothing Then
                Continue For
            End If

            scrollable = TryCast(child, IMASPanelShellScrollableHostedContent)
            If scrollable IsNot Nothing Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Same first-match search as the scrollable lookup, applied to the hosted-content interface.
    ''' </summary>
    Private Function TryGetPanelShellHostedContent(ByRef hosted As IMASPanelShellHostedContent) As Boolean
        hosted = Nothing
        Dim children() As DRAVOLIOControlBase = _layer.GetSnapshot()
        For i As Integer = 0 To children.Length - 1
            Dim child As DRAVOLIOControlBase = children(i)
            If child Is Nothing Then
                Continue For
            End If

            hosted = TryCast(child, IMASPanelShellHostedContent)
            If hosted IsNot Nothing Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns SKRect.Empty when there is no session or reading AvailableBoundsPx throws; the drag
    ''' controller receives that empty rectangle as is.
    ''' </summary>
    Private Function ResolveAvailableBoundsPx() As SKRect
        If _session Is Nothing Then
            Return SKRect.Empty
        End If

        Try
            Return _session.AvailableBoundsPx
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(ResolveAvailableBoundsPx))
        End Try

        Return SKRect.Empty
    End Function

    ''' <summary>
    ''' Divides the pixel bounds by ctx.Dpi, treating a zero, negative, NaN or infinite value as 1.
    ''' Example: (0, 0, 300, 150) at 1.5 gives (0, 0, 200, 100). Every root child gets the same
    ''' rectangle, and children that already match within tolerance are left alone so they are not
    ''' re-laid out each frame.
    ''' </summary>
    Private Sub UpdateRootBoundsLogical(ctx As DRAVOLIOThemeContext, boundsPx As SKRect)
        If ctx Is Nothing Then
            Return
        End If

        Dim dpi As Single = ctx.Dpi
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
            dpi = 1.0F
        End If

        Dim boundsLogical As New SKRect(
            boundsPx.Left / dpi,
            boundsPx.Top / dpi,
            boundsPx.Right / dpi,
            boundsPx.Bottom / dpi)

        Dim children() As DRAVOLIOControlBase = _layer.GetSnapshot()
        For i As Integer = 0 To children.Length - 1
            Dim child As DRAVOLIOControlBase = children(i)
            If child Is Nothing Then
                Continue For
            End If
            If SameRectLogical(child.BoundsLogical, boundsLogical) Then
                Continue For
            End If

            child.SetLocalLayoutBoundsInternal(boundsLogical)
        Next
    End Sub

    ''' <summary>
    ''' Each edge may differ by up to 0.001 logical units and still count as equal, absorbing float
    ''' rounding from the division.
    ''' </summary>
    Private Shared Function SameRectLogical(left As SKRect, right As SKRect) As Boolean
        Return Math.Abs(left.Left - right.Left) <= 0.001F _
            AndAlso Math.Abs(left.Top - right.Top) <= 0.001F _
            AndAlso Math.Abs(left.Right - right.Right) <= 0.001F _
            AndAlso Math.Abs(left.Bottom - right.Bottom) <= 0.001F
    End Function

    ''' <summary>
    ''' Does nothing after disposal, and any exception from the callback is swallowed so render and
    ''' input paths keep running.
    ''' </summary>
    Private Sub RequestInvalidate()
        If _disposed Then
            Return
        End If

        Try
            If _invalidate IsNot Nothing Then
                _invalidate()
            End If
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RequestInvalidate))
        End Try
    End Sub

    ''' <summary>
    ''' Idempotent. The flag is set first so invalidations triggered during teardown are dropped.
    ''' Exceptions from disposing the layer are swallowed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        _disposed = True
        ResetPanelShellCloseInteraction()
        _session = Nothing
        _panelShellDrag.Cancel()

        Try
            _layer.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Dispose))
        End Try
    End Sub

End Class
End Namespace
