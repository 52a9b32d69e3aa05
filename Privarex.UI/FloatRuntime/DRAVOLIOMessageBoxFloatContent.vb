' Presents a message box as floating content: the request is normalized once at construction, and
' each render then measures and lays out a centered panel and stores that layout and panel
' rectangle for input handling. Pointer input is routed against the last stored layout. A header
' press starts a panel drag that moves the session bounds, the scroll rail captures drags and
' wheel, and close, checkbox and button presses take effect only if the release lands on the same
' target. Completion turns the chosen result into a float result and close reason and hands both
' to the attached session. Pointer handlers do nothing until a render has produced a layout.
Imports Privarex.UI.Components
Imports Privarex.UI.Rendering
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General

Namespace FloatRuntime

    ''' <summary>
    ''' Owns its renderer and scroll adapter, so it must be disposed; after Dispose every render and
    ''' input call returns early.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMessageBoxFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements Layout.IMASFloatSurfaceSizeContract
        Implements IDisposable

        ''' <summary>
        ''' Holds the object passed to the constructor, not a copy, because NormalizeRequest fills
        ''' defaults into the source itself. Checkbox toggles are also written back here, so the
        ''' caller's request sees the final checked value.
        ''' </summary>
        Private ReadOnly _request As MessageBoxRequest
        Private ReadOnly _renderer As MessageBoxRenderer
        ''' <summary>
        ''' Shared hover, pressed and scroll-offset state that the renderer reads on every Render
        ''' call; the input handlers only mutate it and then request a repaint.
        ''' </summary>
        Private ReadOnly _state As MessageBoxInteractionState
        ''' <summary>
        ''' Optional repaint callback; when Nothing, state changes become visible only on the host's
        ''' next render.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        Private ReadOnly _panelShellDrag As New DRAVOLIOPanelShellDragController()

        Private _session As IMASFloatSession
        Private _scroll As SkiaScroll.SkiaScrollAdapter
        Private _scrollCtx As Theming.DRAVOLIOThemeContext
        ''' <summary>
        ''' Layout from the most recent RenderFloat; every hit test reads it, so it is Nothing
        ''' before the first render and again after Dispose.
        ''' </summary>
        Private _layout As MessageBoxLayoutResult
        ''' <summary>
        ''' Panel rectangle in pixels from the last render; HitTestFloat falls back to the host
        ''' bounds while this is still empty.
        ''' </summary>
        Private _panelRectPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        ''' <summary>
        ''' Index of the button captured on pointer down, or -1 when no button press is in progress.
        ''' </summary>
        Private _pressedButtonIndex As Integer = -1
        Private _pressedClose As Boolean
        Private _pressedCheckBox As Boolean
        ''' <summary>
        ''' True from a pointer down on the scroll rail until the matching pointer up, so moves and
        ''' the release are routed to the scroll adapter even outside the rail.
        ''' </summary>
        Private _scrollDragging As Boolean
        ''' <summary>
        ''' Drives the highlighted scrollbar drawing and lets HandleContentScrollMove report one
        ''' extra change when the pointer leaves the rail.
        ''' </summary>
        Private _isOverScrollbar As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Normalization happens only here, so later edits to the request's button list are not
        ''' re-normalized before layout.
        ''' </summary>
        Friend Sub New(request As MessageBoxRequest, Optional invalidate As Action = Nothing)
            _request = NormalizeRequest(request)
            _renderer = New MessageBoxRenderer()
            _state = New MessageBoxInteractionState()
            _invalidate = invalidate
        End Sub

        Public ReadOnly Property Name() As String Implements IMASFloatContent.Name
            Get
                Return NameOf(DRAVOLIOMessageBoxFloatContent)
            End Get
        End Property

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        ''' <summary>
        ''' Cancels any header drag and scroll capture and clears both pressed and hover state, so a
        ''' later session does not inherit a half-finished press.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            _panelShellDrag.Cancel()
            CancelScrollInteraction()
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Delegates to the standard surface resolver with the message box kind, after normalizing
        ''' the size intent.
        ''' </summary>
        Private Function MeasureFloatSurface(
            context As Layout.DRAVOLIOSizeContext,
            availableSize As SkiaSharp.SKSize,
            intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult _
            Implements Layout.IMASFloatSurfaceSizeContract.MeasureFloatSurface

            Return Layout.DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
                Layout.DRAVOLIOFloatSurfaceKind.MessageBox,
                context,
                availableSize,
                Layout.DRAVOLIOSize.Normalize(intent))
        End Function

        Public ReadOnly Property [AcceptsPointerInput]() As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property [AcceptsKeyboardInput]() As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property [AcceptsTextInput]() As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Outside clicks close the float only when the request allows backdrop dismissal; they are
        ''' swallowed either way, as SwallowOutsidePointer below shows.
        ''' </summary>
        Public ReadOnly Property [CloseOnOutsidePointer]() As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return _request.AllowBackdropDismiss
            End Get
        End Property

        Public ReadOnly Property [SwallowOutsidePointer]() As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Escape is handled by KeyDownFloat instead, which completes with the request's
        ''' EscapeResult and the EscapeKey close reason.
        ''' </summary>
        Public ReadOnly Property [CloseOnEscape]() As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Rendering is also the layout pass: measure, panel rectangle and layout are recomputed on
        ''' every call and stored for the input handlers. The scroll adapter must receive the new
        ''' host rectangle before the offset is clamped, and the button state list must match the
        ''' new button count before the renderer indexes it.
        ''' </summary>
        Friend Sub RenderFloat(
            canvas As SkiaSharp.SKCanvas,
            ctx As Theming.DRAVOLIOThemeContext,
            boundsPx As SkiaSharp.SKRect) Implements IMASFloatRenderableContent.RenderFloat

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse boundsPx.IsEmpty OrElse boundsPx.Width <= 0 OrElse boundsPx.Height <= 0 Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' A request-supplied metrics object wins; otherwise fresh defaults are created on
            ' every render.
            Dim metrics As MessageBoxMetrics = If(_request.MetricsOverride, MessageBoxMetricsDefaults.Create())
            Dim measure As MessageBoxMeasureResult = MessageBoxMeasureEngine.Measure(dpi, _request, ctx, metrics)
            Dim panelRect As SkiaSharp.SKRect = ResolvePanelRect(boundsPx, measure, dpi, metrics)

            _panelRectPx = panelRect
            _layout = MessageBoxLayoutEngine.Compute(panelRect, dpi, _request, measure, metrics)

            EnsureScrollForContext(ctx)
            UpdateContentScrollHost(dpi)

            ' Sizing the state list here keeps it in step with the layout even when no pointer
            ' event has arrived since the button count changed.
            EnsureButtonStates(GetButtonCount())
            ClampScrollOffset()
            _renderer.Render(canvas, ctx, panelRect, _request, _state, _layout)
            ' Drawn after the panel so the scrollbar sits on top of the content.
            DrawContentScrollbar(canvas)
        End Sub

        ''' <summary>
        ''' Centers the measured panel inside the host. Example: host 0,0,1000,800 at dpi 1 with a
        ''' measure of 0 and no metrics gives 450 by 170, so left = (1000 - 450) / 2 = 275 and top =
        ''' (800 - 170) / 2 = 315, then half-pixel snapped.
        ''' </summary>
        Private Shared Function ResolvePanelRect(
            hostBoundsPx As SkiaSharp.SKRect,
            measure As MessageBoxMeasureResult,
            dpi As Single,
            metrics As MessageBoxMetrics) As SkiaSharp.SKRect

            If hostBoundsPx.IsEmpty Then Return SkiaSharp.SKRect.Empty

            Dim width As Single = 0.0F
            Dim height As Single = 0.0F
            If measure IsNot Nothing Then
                width = measure.PanelWidth
                height = measure.PanelHeight
            End If

            ' Sizes of 1 px or less are treated as unmeasured and replaced by the fixed panel size
            ' scaled by dpi.
            If width <= 1.0F Then width = If(metrics Is Nothing, 450.0F, metrics.FixedPanelWidth) * dpi
            If height <= 1.0F Then height = If(metrics Is Nothing, 170.0F, metrics.FixedPanelHeight) * dpi
            ' A panel larger than the host is shrunk to the host; for example, a measured 1200 px
            ' wide in a 1000 px host becomes 1000 px, and its left edge equals the host's left.
            width = Math.Min(Math.Max(1.0F, width), Math.Max(1.0F, hostBoundsPx.Width))
            height = Math.Min(Math.Max(1.0F, height), Math.Max(1.0F, hostBoundsPx.Height))

            Dim left As Single = hostBoundsPx.Left + (hostBoundsPx.Width - width) * 0.5F
            Dim top As Single = hostBoundsPx.Top + (hostBoundsPx.Height - height) * 0.5F
            Return PixelSnap.SnapRectHalf(New SkiaSharp.SKRect(left, top, left + width, top + height))
        End Function

        Friend Function HitTestFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            boundsPx As SkiaSharp.SKRect,
            ptPx As SkiaSharp.SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat

            ' Before the first render the panel rectangle is empty, so the whole surface counts as
            ' a hit.
            Return Contains(If(Not _panelRectPx.IsEmpty, _panelRectPx, boundsPx), ptPx)
        End Function

        Friend Sub PointerMoveFloat(ctx As Theming.DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint) _
            Implements IMASFloatRoutedInputContent.PointerMoveFloat

            If PointerMoveFloatVisualChanged(ctx, ptPx) Then
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Checks in priority order (panel drag, then scroll capture, then hover of close, checkbox
        ''' and buttons) and returns whether anything visible changed, so PointerMoveFloat repaints
        ''' only when needed.
        ''' </summary>
        Friend Function PointerMoveFloatVisualChanged(
            ctx As Theming.DRAVOLIOThemeContext,
            ptPx As SkiaSharp.SKPoint) As Boolean _
            Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged

            If _disposed OrElse _layout Is Nothing Then Return False

            ' While dragging, each move computes a new rectangle within the available bounds and
            ' pushes it to the session; a drag move always counts as a change.
            If _panelShellDrag.IsDragging Then
                Dim nextRect As SkiaSharp.SKRect = _panelShellDrag.DragTo(ptPx, ResolveAvailableBoundsPx())
                If _session IsNot Nothing Then
                    _session.TrySetBoundsPx(nextRect)
                End If
                Return True
            End If

            ' When the scroll region claims the move, the hover updates below are skipped, because
            ' that method has already cleared the other hover flags.
            If HandleContentScrollMove(ptPx) Then
                Return True
            End If

            Dim changed As Boolean = False
            Dim closeHover As Boolean = _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx)
            If _state.CloseHover <> closeHover Then
                _state.CloseHover = closeHover
                changed = True
            End If

            Dim checkBoxHover As Boolean = IsCheckBoxHit(ptPx)
            If _state.CheckBoxHover <> checkBoxHover Then
                _state.CheckBoxHover = checkBoxHover
                changed = True
            End If

            ' Passing the captured index means a pressed button shows pressed only while the
            ' pointer is still over it.
            If SyncButtonStatesFromPointer(ptPx, _pressedButtonIndex) Then
                changed = True
            End If

            Return changed

        End Function

        ''' <summary>
        ''' Only the left button is handled. The order of hit checks is close, checkbox, scroll
        ''' rail, buttons, then header drag. A press anywhere else inside the panel is still
        ''' reported as handled.
        ''' </summary>
        Friend Function PointerDownFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            ptPx As SkiaSharp.SKPoint,
            button As Windows.Forms.MouseButtons) As Boolean _
            Implements IMASFloatRoutedInputContent.PointerDownFloat

            If _disposed OrElse button <> Windows.Forms.MouseButtons.Left OrElse _layout Is Nothing Then Return False

            ' Clears pressed flags but keeps hover, then runs a move at the down point so hover is
            ' current before the press is recorded.
            ResetPointerState(False)
            PointerMoveFloat(ctx, ptPx)

            If _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx) Then
                _pressedClose = True
                _state.ClosePressed = True
                ' Only one target may look pressed at a time, so any stale button press is
                ' cleared.
                ClearButtonPressedStates()
                RequestInvalidate()
                Return True
            End If

            If IsCheckBoxHit(ptPx) Then
                _pressedCheckBox = True
                _state.CheckBoxPressed = True
                ClearButtonPressedStates()
                RequestInvalidate()
                Return True
            End If

            If HandleContentScrollDown(ptPx) Then
                Return True
            End If

            Dim buttonIndex As Integer = HitButtonIndex(ptPx)
            If buttonIndex >= 0 Then
                _pressedButtonIndex = buttonIndex
                SyncButtonStatesFromPointer(ptPx, _pressedButtonIndex)
                RequestInvalidate()
                Return True
            End If

            If TryBeginPanelShellDrag(ptPx, button) Then
                Return True
            End If

            ' Returns True for clicks on the panel body so they do not fall through, and False
            ' outside the panel.
            Return Contains(_panelRectPx, ptPx)

        End Function

        ''' <summary>
        ''' Active drag and scroll captures are ended first. Otherwise a press completes only when
        ''' the release lands on the target that was pressed; releasing elsewhere just cancels it.
        ''' </summary>
        Friend Function PointerUpFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            ptPx As SkiaSharp.SKPoint,
            button As Windows.Forms.MouseButtons) As Boolean _
            Implements IMASFloatRoutedInputContent.PointerUpFloat

            If _disposed OrElse button <> Windows.Forms.MouseButtons.Left OrElse _layout Is Nothing Then Return False

            If _panelShellDrag.IsDragging Then
                _panelShellDrag.EndDrag()
                RequestInvalidate()
                Return True
            End If

            If _scrollDragging Then
                _scrollDragging = False
                CompleteContentScrollPointerUp()
                RequestInvalidate()
                Return True
            End If

            Dim handled As Boolean = False
            If _pressedClose Then
                handled = True
                If _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx) Then
                    ResetPointerState()
                    ' The close button always yields the Close result with the Cancelled close
                    ' reason.
                    Complete(MessageBoxResult.Close, DRAVOLIOFloatCloseReason.Cancelled)
                    Return True
                End If
            End If

            If _pressedCheckBox Then
                handled = True
                If IsCheckBoxHit(ptPx) Then
                    ' The toggle is written into the request itself; the renderer reads it from
                    ' there on the next frame.
                    _request.CheckBoxChecked = Not _request.CheckBoxChecked
                End If
                ResetPointerState(False)
                ' Hover is resynced with no pressed index, so the release point shows plain hover.
                SyncButtonStatesFromPointer(ptPx, -1)
                RequestInvalidate()
                Return True
            End If

            If _pressedButtonIndex >= 0 Then
                handled = True
                Dim pressedIndex As Integer = _pressedButtonIndex
                ' Example: press button 1, slide onto button 0 and release; HitButtonIndex returns
                ' 0, not 1, so nothing completes and the code falls through to the reset below.
                If HitButtonIndex(ptPx) = pressedIndex Then
                    Dim result As MessageBoxResult = ResolveButtonResult(pressedIndex)
                    ResetPointerState()
                    Complete(result)
                    Return True
                End If
            End If

            ResetPointerState(False)
            SyncButtonStatesFromPointer(ptPx, -1)
            RequestInvalidate()
            ' Still True when a close or button press was captured but released elsewhere, so that
            ' release is not passed on.
            Return handled

        End Function

        ''' <summary>
        ''' A drag needs a session and its current bounds, because dragging moves the session's
        ''' bounds; only a press on the shell's Header target starts one.
        ''' </summary>
        Private Function TryBeginPanelShellDrag(
            ptPx As SkiaSharp.SKPoint,
            button As Windows.Forms.MouseButtons) As Boolean

            If _session Is Nothing Then Return False

            If _layout Is Nothing OrElse _layout.ShellResult Is Nothing Then Return False
            If _layout.ShellResult.HitTest(ptPx) <> DRAVOLIOPanelShellHitTarget.Header Then Return False

            Dim boundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
            If Not _session.TryGetBoundsPx(boundsPx) Then Return False

            Return _panelShellDrag.BeginDrag(ptPx, _layout.ShellResult, boundsPx, button)
        End Function

        ''' <summary>
        ''' Returns an empty rectangle when there is no session or when reading the bounds throws.
        ''' </summary>
        Private Function ResolveAvailableBoundsPx() As SkiaSharp.SKRect
            If _session Is Nothing Then Return SkiaSharp.SKRect.Empty

            Try
                Return _session.AvailableBoundsPx
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "MessageBox.Float.ResolveAvailableBounds",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ResolveAvailableBoundsPx")
            End Try

            Return SkiaSharp.SKRect.Empty
        End Function

        Friend Function PointerWheelFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            ptPx As SkiaSharp.SKPoint,
            delta As Integer) As Boolean _
            Implements IMASFloatRoutedInputContent.PointerWheelFloat

            ' Wheel input is claimed only while the content overflows and the pointer is over the
            ' viewport or the scroll rail.
            If _disposed OrElse _layout Is Nothing OrElse Not _layout.HasScrollableContent Then Return False

            If Not Contains(_layout.ContentViewportRect, ptPx) AndAlso
               Not Contains(_layout.ContentScrollRailRect, ptPx) Then
                Return False
            End If

            ' Step is 12% of the viewport height, at least 12 px; for example, a 200 px viewport
            ' gives 24 and an 80 px viewport gives 12 rather than 9.6.
            Dim [step] As Single = Math.Max(12.0F, _layout.ContentViewportRect.Height * 0.12F)
            If _scroll IsNot Nothing Then
                Try
                    _scroll.MouseWheel(delta, [step])
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "MessageBox.Float.ScrollWheel",
                        "PointerWheelFloat")
                End Try
            ElseIf delta > 0 Then
                _state.ContentScrollOffsetY -= [step]
            ElseIf delta < 0 Then
                _state.ContentScrollOffsetY += [step]
            End If

            ' With no adapter this sync does nothing, so the fallback offset stands; the clamp
            ' then keeps either result in range.
            SyncScrollOffsetFromAdapter()
            ClampScrollOffset()
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' The adapter is created lazily and its theme is refreshed only when the context is a
        ''' different reference from the last one seen.
        ''' </summary>
        Private Sub EnsureScrollForContext(ctx As Theming.DRAVOLIOThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return

            If _scroll Is Nothing Then
                Try
                    _scroll = Scroll.ScrollFactory.Create(ctx, AddressOf RequestInvalidate, 10.0F, 36.0F, Nothing)
                    _scrollCtx = ctx
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "MessageBox.Float.ScrollCreate",
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "EnsureScrollForContext")
                    ' Leaving the adapter Nothing after a failure makes the next render try
                    ' creation again.
                    _scroll = Nothing
                    _scrollCtx = Nothing
                End Try
            ElseIf Not ReferenceEquals(_scrollCtx, ctx) Then
                Try
                    _scroll.UpdateThemeContext(ctx)
                    _scrollCtx = ctx
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "MessageBox.Float.ScrollThemeUpdate",
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "EnsureScrollForContext")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Keeps the adapter's host rectangle and content height current after each layout and
        ''' mirrors its offset into the shared state.
        ''' </summary>
        Private Sub UpdateContentScrollHost(dpi As Single)
            If _layout Is Nothing Then
                _state.ContentScrollOffsetY = 0.0F
                Return
            End If

            If Not _layout.HasScrollableContent Then
                ' When content stops overflowing, the offset is forced to 0 and any scroll capture
                ' or hover is cancelled, so no stale drag continues.
                Dim wasInteracting As Boolean = _scrollDragging OrElse _isOverScrollbar OrElse _state.ContentScrollOffsetY > 0.0F
                _state.ContentScrollOffsetY = 0.0F
                If wasInteracting Then CancelScrollInteraction()
                Return
            End If

            If _scroll Is Nothing Then Return
            If _layout.ContentScrollHostRect.IsEmpty Then Return

            ' The content height passed on is at least the host height, so the adapter never gets
            ' content shorter than its viewport.
            Dim contentHeight As Single = Math.Max(
                _layout.ContentScrollHostRect.Height,
                _layout.ContentRect.Height)

            Try
                _scroll.Update(_layout.ContentScrollHostRect, dpi, contentHeight)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "MessageBox.Float.ScrollUpdate",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "UpdateContentScrollHost")
            End Try

            ' The adapter's offset is authoritative, so it overwrites the shared state after every
            ' update.
            SyncScrollOffsetFromAdapter()
        End Sub

        ''' <summary>
        ''' If reading the offset throws, the previous shared value is kept.
        ''' </summary>
        Private Sub SyncScrollOffsetFromAdapter()
            If _scroll Is Nothing Then Return
            Try
                _state.ContentScrollOffsetY = _scroll.Offset
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "MessageBox.Float.ScrollOffset",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SyncScrollOffsetFromAdapter")
            End Try
        End Sub

        Private Sub DrawContentScrollbar(canvas As SkiaSharp.SKCanvas)
            If _disposed OrElse canvas Is Nothing OrElse _layout Is Nothing Then Return
            If Not _layout.HasScrollableContent OrElse _scroll Is Nothing Then Return
            Try
                ' The scrollbar is drawn highlighted while the pointer is over it or dragging it.
                _scroll.Draw(canvas, _isOverScrollbar OrElse _scrollDragging)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "MessageBox.Float.ScrollDraw",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "DrawContentScrollbar")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the scroll region claims the move, and once more when the pointer has
        ''' just left the rail, so the highlight is repainted off.
        ''' </summary>
        Private Function HandleContentScrollMove(ptPx As SkiaSharp.SKPoint) As Boolean
            If _layout Is Nothing Then Return False

            If Not _layout.HasScrollableContent Then
                _isOverScrollbar = False
                _scrollDragging = False
                Return False
            End If

            If _scroll Is Nothing Then Return False

            Dim overScrollbar As Boolean = IsContentScrollHit(ptPx)
            ' During a drag the move is routed to the adapter even when the pointer is off the
            ' rail, and all other hover visuals are cleared.
            If _scrollDragging OrElse overScrollbar Then
                _isOverScrollbar = True
                ClearButtonHoverStates()
                _state.CloseHover = False
                _state.CheckBoxHover = False
                Try
                    _scroll.MouseMove(ptPx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "MessageBox.Float.ScrollMove",
                        "HandleContentScrollMove")
                End Try
                SyncScrollOffsetFromAdapter()
                ClampScrollOffset()
                Return True
            End If

            If _isOverScrollbar Then
                _isOverScrollbar = False
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Claims a press on the widened rail hit area and starts scroll capture, passing the same
        ''' step formula used for the wheel.
        ''' </summary>
        Private Function HandleContentScrollDown(ptPx As SkiaSharp.SKPoint) As Boolean
            If _layout Is Nothing OrElse Not _layout.HasScrollableContent OrElse _scroll Is Nothing Then
                Return False
            End If

            If Not IsContentScrollHit(ptPx) Then Return False

            _isOverScrollbar = True
            _scrollDragging = True
            ClearButtonPressedStates()
            ClearButtonHoverStates()

            Dim [step] As Single = Math.Max(12.0F, _layout.ContentViewportRect.Height * 0.12F)
            Try
                _scroll.MouseDown(ptPx, [step], 0.86F)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "MessageBox.Float.ScrollDown",
                    "HandleContentScrollDown")
                ' If the adapter fails, capture is dropped so the following release is not routed
                ' to scroll handling.
                _scrollDragging = False
            End Try

            SyncScrollOffsetFromAdapter()
            ClampScrollOffset()
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' Lets the adapter finish its drag, then re-reads and clamps the offset, which may have
        ''' changed on release.
        ''' </summary>
        Private Sub CompleteContentScrollPointerUp()
            If _scroll Is Nothing Then Return
            Try
                _scroll.MouseUp()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "MessageBox.Float.ScrollUp",
                    "CompleteContentScrollPointerUp")
            End Try
            SyncScrollOffsetFromAdapter()
            ClampScrollOffset()
        End Sub

        ''' <summary>
        ''' The local flags are cleared before the adapter call, so they reset even if the adapter
        ''' throws.
        ''' </summary>
        Private Sub CancelScrollInteraction()
            _scrollDragging = False
            _isOverScrollbar = False
            If _scroll IsNot Nothing Then
                Try
                    _scroll.CancelInteraction()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "MessageBox.Float.ScrollCancel",
                        "CancelScrollInteraction")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The rail is widened on each side by 35% of its width, at least 3 px; an 8 px rail gains
        ''' 3 px per side (2.8 is raised to 3), giving a 14 px hit zone. The height is not widened.
        ''' </summary>
        Private Function IsContentScrollHit(ptPx As SkiaSharp.SKPoint) As Boolean
            If _layout Is Nothing OrElse _layout.ContentScrollRailRect.IsEmpty Then Return False
            Dim hit As SkiaSharp.SKRect = _layout.ContentScrollRailRect
            hit.Inflate(Math.Max(3.0F, hit.Width * 0.35F), 0.0F)
            Return Contains(hit, ptPx)
        End Function

        ''' <summary>
        ''' Works even before the first render because no layout is needed. Enter and Return are the
        ''' same key value; both complete with the request's DefaultResult.
        ''' </summary>
        Friend Function KeyDownFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            keyCode As Windows.Forms.Keys) As Boolean _
            Implements IMASFloatRoutedInputContent.KeyDownFloat

            If _disposed Then Return False

            Select Case keyCode
                Case Windows.Forms.Keys.Enter, Windows.Forms.Keys.Return
                    Complete(_request.DefaultResult)
                    Return True
                Case Windows.Forms.Keys.Escape
                    Complete(_request.EscapeResult, DRAVOLIOFloatCloseReason.EscapeKey)
                    Return True
            End Select

            Return False
        End Function

        Friend Function KeyUpFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            keyCode As Windows.Forms.Keys) As Boolean _
            Implements IMASFloatRoutedInputContent.KeyUpFloat

            Return False
        End Function

        ''' <summary>
        ''' Text input is always declined, in line with AcceptsTextInput being False.
        ''' </summary>
        Friend Function TextInputFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            text As String) As Boolean _
            Implements IMASFloatRoutedInputContent.TextInputFloat

            Return False
        End Function

        Friend Function Win32ImeMessageFloat(
            ctx As Theming.DRAVOLIOThemeContext,
            hwnd As IntPtr,
            message As Integer,
            wParam As IntPtr,
            lParam As IntPtr) As Boolean _
            Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat

            Return False
        End Function

        ''' <summary>
        ''' None is mapped to Close before the close reason is derived; for example, Yes gives the
        ''' Accepted reason and Close gives Cancelled.
        ''' </summary>
        Private Sub Complete(result As MessageBoxResult)
            If result = MessageBoxResult.None Then result = MessageBoxResult.Close
            Complete(result, ResolveCloseReason(result))
        End Sub

        ''' <summary>
        ''' Ignored after Dispose; without an attached session the result is silently dropped.
        ''' </summary>
        Private Sub Complete(
            result As MessageBoxResult,
            closeReason As DRAVOLIOFloatCloseReason)

            If _disposed Then Return
            If result = MessageBoxResult.None Then result = MessageBoxResult.Close

            Dim session As IMASFloatSession = _session
            If session IsNot Nothing Then
                session.Complete(CreateFloatResult(result), closeReason)
            End If
        End Sub

        ''' <summary>
        ''' Cancel and No become a cancelled float result, Close becomes dismissed, and every other
        ''' value, including Yes and OK, is accepted.
        ''' </summary>
        Private Shared Function CreateFloatResult(result As MessageBoxResult) As DRAVOLIOFloatResult
            Select Case result
                Case MessageBoxResult.Cancel, MessageBoxResult.No
                    Return DRAVOLIOFloatResult.Cancelled(result)
                Case MessageBoxResult.Close
                    Return DRAVOLIOFloatResult.Dismissed(result)
                Case Else
                    Return DRAVOLIOFloatResult.Accepted(result)
            End Select
        End Function

        ''' <summary>
        ''' Close shares the Cancelled reason with Cancel and No, even though CreateFloatResult
        ''' marks Close as dismissed rather than cancelled.
        ''' </summary>
        Private Shared Function ResolveCloseReason(result As MessageBoxResult) As DRAVOLIOFloatCloseReason
            Select Case result
                Case MessageBoxResult.Cancel, MessageBoxResult.No
                    Return DRAVOLIOFloatCloseReason.Cancelled
                Case MessageBoxResult.Close
                    Return DRAVOLIOFloatCloseReason.Cancelled
                Case Else
                    Return DRAVOLIOFloatCloseReason.Accepted
            End Select
        End Function

        ''' <summary>
        ''' An explicit entry in ButtonResults wins unless it is None; next the resolver is asked
        ''' for the safe button at that index. Otherwise None is returned, which Complete turns into
        ''' Close.
        ''' </summary>
        Private Function ResolveButtonResult(index As Integer) As MessageBoxResult
            If index < 0 Then Return MessageBoxResult.None

            If _request.ButtonResults IsNot Nothing AndAlso index < _request.ButtonResults.Count Then
                Dim explicitResult As MessageBoxResult = _request.ButtonResults(index)
                If explicitResult <> MessageBoxResult.None Then Return explicitResult
            End If

            Dim buttons As IReadOnlyList(Of Components.DRAVOLIOButtonSpec) = MessageBoxLayoutEngine.GetSafeButtons(_request)
            If buttons IsNot Nothing AndAlso index < buttons.Count Then
                Return MessageBoxResultResolver.Resolve(_request, buttons(index), index)
            End If

            Return MessageBoxResult.None
        End Function

        ''' <summary>
        ''' Fills defaults in place: null strings become empty, no buttons become the OK preset, and
        ''' a missing default or escape result becomes OK or Close.
        ''' </summary>
        Private Shared Function NormalizeRequest(source As MessageBoxRequest) As MessageBoxRequest
            Dim request As MessageBoxRequest = If(source, New MessageBoxRequest())
            request.Title = If(request.Title, String.Empty)
            request.Message = If(request.Message, String.Empty)
            request.Detail = If(request.Detail, String.Empty)

            If request.Buttons Is Nothing OrElse request.Buttons.Count = 0 Then
                request.Buttons = MessageBoxPresets.OK()
            End If

            ' Any count mismatch discards the whole list; for example, 3 buttons with 2 results
            ' rebuilds all 3 entries through the resolver.
            If request.ButtonResults Is Nothing OrElse request.ButtonResults.Count <> request.Buttons.Count Then
                Dim results As New List(Of MessageBoxResult)()
                For i As Integer = 0 To request.Buttons.Count - 1
                    results.Add(MessageBoxResultResolver.Resolve(request, request.Buttons(i), i))
                Next
                request.ButtonResults = results
            End If

            If request.DefaultResult = MessageBoxResult.None Then
                request.DefaultResult = MessageBoxResult.OK
            End If

            If request.EscapeResult = MessageBoxResult.None Then
                request.EscapeResult = MessageBoxResult.Close
            End If

            If request.CompanyIcon Is Nothing Then
                request.CompanyIcon = New MessageBoxCompanyIconSpec()
            End If

            request.CheckBoxText = If(request.CheckBoxText, String.Empty)
            ' A hidden checkbox is forced unchecked, so callers never read a checked value the
            ' user could not see.
            If Not request.ShowCheckBox Then
                request.CheckBoxChecked = False
            End If

            Return request
        End Function

        ''' <summary>
        ''' Returns the first button whose rectangle holds the point; because edges are inclusive, a
        ''' point on a shared edge goes to the lower index.
        ''' </summary>
        Private Function HitButtonIndex(ptPx As SkiaSharp.SKPoint) As Integer
            If _layout Is Nothing OrElse _layout.ButtonRects Is Nothing Then Return -1

            For i As Integer = 0 To _layout.ButtonRects.Count - 1
                If Contains(_layout.ButtonRects(i), ptPx) Then Return i
            Next

            Return -1
        End Function

        Private Function IsCheckBoxHit(ptPx As SkiaSharp.SKPoint) As Boolean
            ' A hidden checkbox is never hit, even if its layout rectangles are non-empty.
            If _layout Is Nothing OrElse Not _request.ShowCheckBox Then Return False

            Return Contains(_layout.CheckBoxRowRect, ptPx) OrElse
                   Contains(_layout.CheckBoxBoxRect, ptPx) OrElse
                   Contains(_layout.CheckBoxTextRect, ptPx)
        End Function

        ''' <summary>
        ''' Keeps the offset within 0 and the layout maximum; a negative maximum, such as -5, is
        ''' treated as 0.
        ''' </summary>
        Private Sub ClampScrollOffset()
            If _layout Is Nothing Then
                _state.ContentScrollOffsetY = 0.0F
                Return
            End If

            Dim maxOffset As Single = Math.Max(0.0F, _layout.MaxContentScrollOffsetY)
            If _state.ContentScrollOffsetY < 0.0F Then
                _state.ContentScrollOffsetY = 0.0F
                Return
            End If

            If _state.ContentScrollOffsetY > maxOffset Then
                _state.ContentScrollOffsetY = maxOffset
            End If
        End Sub

        ''' <summary>
        ''' Passing False keeps hover visuals for a pointer that is still in place; the default also
        ''' clears all hover state.
        ''' </summary>
        Private Sub ResetPointerState(Optional clearHover As Boolean = True)
            _pressedButtonIndex = -1
            _pressedClose = False
            _pressedCheckBox = False

            If _state IsNot Nothing Then
                _state.ClosePressed = False
                _state.CheckBoxPressed = False
                If clearHover Then
                    _state.CloseHover = False
                    _state.CheckBoxHover = False
                End If
            End If

            ClearButtonPressedStates()
            If clearHover Then
                ClearButtonHoverStates()
            End If
        End Sub

        ''' <summary>
        ''' Edges are inclusive on all four sides, and a rectangle reporting IsEmpty never contains
        ''' a point.
        ''' </summary>
        Private Shared Function Contains(rect As SkiaSharp.SKRect, pt As SkiaSharp.SKPoint) As Boolean
            If rect.IsEmpty Then Return False

            Return pt.X >= rect.Left AndAlso pt.X <= rect.Right AndAlso
                   pt.Y >= rect.Top AndAlso pt.Y <= rect.Bottom
        End Function

        ''' <summary>
        ''' Exceptions from the host callback are swallowed, so input handling never fails because
        ''' of a repaint request.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _invalidate Is Nothing Then Return
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "MessageBox.Float.RequestInvalidate",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RequestInvalidate")
            End Try
        End Sub

        ''' <summary>
        ''' Calling Dispose again has no effect. The scroll reference is cleared in Finally even if
        ''' disposing it throws, and clearing the layout makes later pointer input return False.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "MessageBox.Float.RendererDispose",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "Dispose")
            End Try

            Try
                If _scroll IsNot Nothing Then
                    _scroll.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "MessageBox.Float.ScrollDispose",
                    "Dispose")
            Finally
                _scroll = Nothing
                _scrollCtx = Nothing
            End Try

            _session = Nothing
            _panelShellDrag.Cancel()
            _layout = Nothing
        End Sub

        Private Function GetButtonCount() As Integer
            If _layout Is Nothing OrElse _layout.ButtonRects Is Nothing Then Return 0
            Return _layout.ButtonRects.Count
        End Function

        ''' <summary>
        ''' Grows the list with default enabled states and trims extra entries from the end; for
        ''' example, 3 states and 2 buttons removes the last state.
        ''' </summary>
        Private Sub EnsureButtonStates(buttonCount As Integer)
            If _state Is Nothing Then Return

            If _state.ButtonStates Is Nothing Then
                _state.ButtonStates = New List(Of DRAVOLIOButtonState)()
            End If

            While _state.ButtonStates.Count < buttonCount
                _state.ButtonStates.Add(DRAVOLIOButtonState.CreateDefault(True))
            End While

            While _state.ButtonStates.Count > buttonCount
                _state.ButtonStates.RemoveAt(_state.ButtonStates.Count - 1)
            End While
        End Sub

        ''' <summary>
        ''' Recomputes hover and pressed for every button from the point, and also forces each one
        ''' enabled and unfocused. Each entry is read, adjusted and stored back at its index.
        ''' Returns whether any flag changed.
        ''' </summary>
        Private Function SyncButtonStatesFromPointer(ptPx As SkiaSharp.SKPoint, pressedIndex As Integer) As Boolean
            If _layout Is Nothing OrElse _layout.ButtonRects Is Nothing Then Return False

            Dim count As Integer = _layout.ButtonRects.Count
            EnsureButtonStates(count)

            Dim changed As Boolean = False
            For i As Integer = 0 To count - 1
                Dim hovered As Boolean = Contains(_layout.ButtonRects(i), ptPx)
                Dim pressed As Boolean = pressedIndex = i AndAlso hovered
                Dim buttonState As DRAVOLIOButtonState = _state.ButtonStates(i)

                If Not buttonState.IsEnabled Then
                    buttonState.IsEnabled = True
                    changed = True
                End If

                If buttonState.IsHovered <> hovered Then
                    buttonState.IsHovered = hovered
                    changed = True
                End If

                If buttonState.IsPressed <> pressed Then
                    buttonState.IsPressed = pressed
                    changed = True
                End If

                If buttonState.IsFocused Then
                    buttonState.IsFocused = False
                    changed = True
                End If

                _state.ButtonStates(i) = buttonState
            Next

            Return changed
        End Function

        ''' <summary>
        ''' Stores back only the entries whose pressed flag actually changes.
        ''' </summary>
        Private Sub ClearButtonPressedStates()
            If _state Is Nothing OrElse _state.ButtonStates Is Nothing Then Return

            For i As Integer = 0 To _state.ButtonStates.Count - 1
                Dim buttonState As DRAVOLIOButtonState = _state.ButtonStates(i)
                If buttonState.IsPressed Then
                    buttonState.IsPressed = False
                    _state.ButtonStates(i) = buttonState
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears hover together with pressed and focus flags, so no button keeps any highlight.
        ''' </summary>
        Private Sub ClearButtonHoverStates()
            If _state Is Nothing OrElse _state.ButtonStates Is Nothing Then Return

            For i As Integer = 0 To _state.ButtonStates.Count - 1
                Dim buttonState As DRAVOLIOButtonState = _state.ButtonStates(i)
                If buttonState.IsHovered OrElse buttonState.IsPressed OrElse buttonState.IsFocused Then
                    buttonState.IsHovered = False
                    buttonState.IsPressed = False
                    buttonState.IsFocused = False
                    _state.ButtonStates(i) = buttonState
                End If
            Next
        End Sub

    End Class

End Namespace
