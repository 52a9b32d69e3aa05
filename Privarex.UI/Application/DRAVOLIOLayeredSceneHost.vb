' Hosts a layered window's drawing and input. Mouse and key events go to a controls layer with a
' theme context from a shared theme host. Each frame clears the bitmap to transparent, then draws
' the caller's scene callback, the controls and the scroll indicators in that order. An optional
' composition layout is measured, arranged and applied onto the same controls layer, and the apply
' state is cached so a repeated call with the same layout can be skipped. Repaint requests are
' merged through one queued BeginInvoke on the owner form. Scroll-state keys share a per-instance
' GUID prefix, so entries from different hosts stay apart.
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Application

    ' Scene host for the layered border-window.
    '
    ' Hosts the shared drawing surface components used by the border scene:
    '   - ThemeHost        : cached DRAVOLIOThemeContext for the current DPI
    '   - ControlsLayer    : animated DRAVOLIOControlBase layer
    '   - DRAVOLIOLayeredWindowPresenter : WS_EX_LAYERED GDI bitmap present pipeline
    '
    ' The same shared components are used by BorderWindowDrawHelper.DrawStandardWindow
    ' so the embedded-form preview path and the layered window produce
    ' pixel-equivalent output.
    '
    ' All GDI operations are dispatched on the layered form's UI thread
    ' (caller responsibility, since PresentLayered internally boxes into a
    ' UI-thread-only HDC).
    Friend NotInheritable Class DRAVOLIOLayeredSceneHost
        Implements IDisposable

        ' Callback shape for driving shared BorderWindowDrawHelper draw
        ' logic onto the layered surface. Caller (BorderWindow) owns the helper instance.
        Friend Delegate Sub DrawSceneCallback(
            ByVal canvas As SKCanvas,
            ByVal width As Integer,
            ByVal height As Integer,
            ByVal ctx As DRAVOLIOThemeContext)

        ''' <summary>
        ''' The owner form receives the queued repaints and gates rendering: nothing renders once it
        ''' is disposed or has no handle.
        ''' </summary>
        Private ReadOnly _owner As Form
        Private ReadOnly _themeHost As ThemeHost
        Private ReadOnly _controlsLayer As Controls.ControlsLayer
        Private ReadOnly _presenter As DRAVOLIOLayeredWindowPresenter
        Private ReadOnly _drawScene As DrawSceneCallback
        Private ReadOnly _compositionApplier As Composition.DRAVOLIOLayoutApplier
        ''' <summary>
        ''' This prefix is fixed for the host's lifetime. Every key this host gives the scroll state
        ''' starts with it, and ClearOwner uses it to drop only this host's scroll entries.
        ''' </summary>
        Private ReadOnly _compositionScrollKeyPrefix As String
        Private ReadOnly _compositionScrollState As Composition.DRAVOLIOCompositionScrollState
        ''' <summary>
        ''' The layout and viewport last applied are kept even after the cache is reset.
        ''' RearrangeCompositionLayoutForScroll and ReapplyCompositionLayout arrange from them
        ''' again.
        ''' </summary>
        Private _compositionLayout As Composition.IMASLayoutNode
        Private _compositionViewportLogical As SKRect
        ''' <summary>
        ''' When False, CanReuseCompositionLayout refuses reuse. The theme stamp, DPI and
        ''' size-profile snapshot below only count while this is True.
        ''' </summary>
        Private _compositionHasAppliedState As Boolean
        Private _compositionAppliedThemeStamp As Int32
        Private _compositionAppliedDpi As Single
        Private _compositionAppliedSizeProfileKind As Layout.DRAVOLIOSizeProfileKind
        ''' <summary>
        ''' Set for the whole of an ApplyCompositionLayout pass. A call that arrives while a pass is
        ''' running never takes the reuse shortcut against half-written state.
        ''' </summary>
        Private _compositionApplying As Boolean
        Private _disposed As Boolean
        ''' <summary>
        ''' True from the moment RenderQueued is posted until it runs. It merges any number of
        ''' SafeInvalidate calls in between into a single render.
        ''' </summary>
        Private _renderQueued As Boolean

        ''' <summary>
        ''' Construction order wires the callbacks. The controls layer gets SafeInvalidate so its
        ''' changes queue a repaint, and it is bound to the theme host. The scroll state gets
        ''' RearrangeCompositionLayoutForScroll so offset changes re-arrange the current layout.
        ''' </summary>
        Friend Sub New(
            ByVal owner As Form,
            ByVal drawScene As DrawSceneCallback,
            Optional ByVal renderPadding As Integer = 2,
            Optional ByVal supersampleScale As Integer = 2)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If drawScene Is Nothing Then Throw New ArgumentNullException(NameOf(drawScene))
            _owner = owner
            _drawScene = drawScene
            _themeHost = New ThemeHost()
            _controlsLayer = New Controls.ControlsLayer(AddressOf SafeInvalidate)
            _controlsLayer.SetHost(_themeHost)
            _presenter = New DRAVOLIOLayeredWindowPresenter(owner, renderPadding, supersampleScale)
            _compositionApplier = New Composition.DRAVOLIOLayoutApplier()
            _compositionScrollState = New Composition.DRAVOLIOCompositionScrollState(AddressOf RearrangeCompositionLayoutForScroll)
            ' The "N" format gives 32 hex digits with no hyphens, so the prefix reads
            ' "LayeredScene.", then the digits, then a trailing dot.
            _compositionScrollKeyPrefix = "LayeredScene." & Guid.NewGuid().ToString("N") & "."
        End Sub

        ' Expose DPI for callers that need to compute logical sizes.
        Friend ReadOnly Property Dpi As Single
            Get
                ' Falls back to 1 when no context is available, for example after dispose or if
                ' the theme fails. It also clamps smaller values up, so a context DPI of 0.75 is
                ' reported as 1.0.
                Dim ctx = EnsureContext()
                Return If(ctx Is Nothing, 1.0F, Math.Max(1.0F, ctx.Dpi))
            End Get
        End Property

        Friend Sub Add(ByVal control As Controls.DRAVOLIOControlBase)
            ThrowIfDisposed()
            ' Unlike FocusControl, a null control here throws instead of being ignored.
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            _controlsLayer.Add(control)
        End Sub

        Friend Sub FocusControl(ByVal control As Controls.DRAVOLIOControlBase)
            ThrowIfDisposed()
            ' A null control is ignored here.
            If control Is Nothing Then Return
            _controlsLayer.FocusControl(control)
        End Sub

        Friend Function BuildCompositionScrollKey(ByVal suffix As String) As String
            ThrowIfDisposed()
            ' A null, empty or whitespace suffix becomes "Scroll". For example, " list " yields
            ' the prefix followed by "list".
            Dim part = If(suffix, String.Empty).Trim()
            If part.Length = 0 Then part = "Scroll"
            Return _compositionScrollKeyPrefix & part
        End Function

        ' PR-11-04 customer-facing Composition bridge for LayeredBorderScene.
        Friend Function ApplyCompositionLayout(ByVal layout As Composition.IMASLayoutNode, ByVal viewportLogical As SKRect) As Boolean
            ' Returns True when the layout was applied or the cached state could be reused. It
            ' returns False for a too-small viewport, a missing theme context, an apply that was
            ' not handled, any diagnostic error, or a caught exception.
            ThrowIfDisposed()
            ' Passing Nothing clears the current layout, and the result of that clear is returned.
            If layout Is Nothing Then Return ClearCompositionLayout()
            ' Each side must exceed 1 logical unit. A 300×1 viewport returns False and leaves the
            ' previously applied layout and cache untouched.
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1.0F OrElse viewportLogical.Height <= 1.0F Then
                Return False
            End If

            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return False
            ' Reuse requires the same layout instance and viewport, plus an unchanged theme stamp,
            ' DPI and size profile. In that case nothing is measured or applied again.
            If CanReuseCompositionLayout(layout, viewportLogical, ctx) Then Return True
            Dim diagnosticBag As New Composition.DRAVOLIOLayoutDiagnosticBag()
            _compositionApplying = True
            Try
                ' Measure gets only the viewport size. Arrange below gets the full rectangle,
                ' including its origin.
                Dim sizeContext = Global.Privarex.UI.Layout.DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(ctx)
                Dim measureContext As New Composition.DRAVOLIOLayoutMeasureContext(New SKSize(viewportLogical.Width, viewportLogical.Height), sizeContext, diagnosticBag)
                layout.Measure(measureContext)

                ' Arrange reads current scroll offsets through GetOffset. Nodes can therefore be
                ' positioned by the offsets that ApplyRequests updates.
                Dim arrangeContext As New Composition.DRAVOLIOLayoutArrangeContext(viewportLogical, sizeContext, diagnosticBag, AddressOf _compositionScrollState.GetOffset)
                Dim arrangeResult = layout.Arrange(arrangeContext)
                ' ApplyRequests returns True when the arrange produced scroll requests that
                ' changed offsets. In that case the layout is arranged once more so positions use
                ' the new offsets. The second round's result is not checked again, so there are at
                ' most two arrange passes and no loop.
                Dim scrollChanged = _compositionScrollState.ApplyRequests(If(arrangeResult Is Nothing, Nothing, arrangeResult.ScrollRequests), _compositionScrollKeyPrefix, ctx)
                If scrollChanged Then
                    arrangeResult = layout.Arrange(arrangeContext)
                    _compositionScrollState.ApplyRequests(If(arrangeResult Is Nothing, Nothing, arrangeResult.ScrollRequests), _compositionScrollKeyPrefix, ctx)
                End If

                Dim applyTarget As New Composition.DRAVOLIOLayoutApplyTarget(_controlsLayer, viewportLogical, ctx, AddressOf SafeInvalidate)
                Dim handled = _compositionApplier.Apply(applyTarget, arrangeResult, diagnosticBag)
                ' The cache is only recorded when the apply was handled with no diagnostic errors.
                ' On failure, the earlier layout, viewport and cache stay as they were.
                If handled AndAlso Not diagnosticBag.HasErrors Then
                    _compositionLayout = layout
                    _compositionViewportLogical = viewportLogical
                    RememberCompositionApplyState(layout, viewportLogical, ctx)
                    ' A scroll change moves content without necessarily changing any control, so a
                    ' repaint is queued explicitly.
                    If scrollChanged Then SafeInvalidate()
                End If
                Return handled AndAlso Not diagnosticBag.HasErrors
            Catch ex As Exception
                ' Any exception from measure, arrange or apply is logged as diagnostic only, and
                ' the method reports False.
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ApplyCompositionLayout",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    179)
                Return False
            Finally
                ' Cleared in Finally so an exception cannot leave reuse permanently blocked.
                _compositionApplying = False
            End Try
        End Function

        ''' <summary>
        ''' Pointer routing returns False after dispose instead of throwing. The scroll state
        ''' decides whether the wheel at this logical point hits one of this host's scroll regions.
        ''' A hit re-arranges the layout with the new offsets, and that re-arrange queues the
        ''' repaint.
        ''' </summary>
        Friend Function RouteCompositionPointerWheel(ByVal pointLogical As SKPoint, ByVal delta As Integer) As Boolean
            If _disposed Then Return False
            If Not _compositionScrollState.TryWheelAt(_compositionScrollKeyPrefix, pointLogical, delta) Then Return False
            RearrangeCompositionLayoutForScroll()
            Return True
        End Function

        ''' <summary>
        ''' A hit on a press re-arranges just like the wheel, so a press on a scroll indicator can
        ''' move content at once.
        ''' </summary>
        Friend Function RouteCompositionPointerDown(ByVal pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            If Not _compositionScrollState.TryPointerDownAt(_compositionScrollKeyPrefix, pointLogical) Then Return False
            RearrangeCompositionLayoutForScroll()
            Return True
        End Function

        ''' <summary>
        ''' While the scroll state accepts the move, each move re-arranges with updated offsets.
        ''' </summary>
        Friend Function RouteCompositionPointerMove(ByVal pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            If Not _compositionScrollState.TryPointerMoveAt(_compositionScrollKeyPrefix, pointLogical) Then Return False
            RearrangeCompositionLayoutForScroll()
            Return True
        End Function

        ''' <summary>
        ''' Release and leave only queue a repaint and do not re-arrange.
        ''' </summary>
        Friend Function RouteCompositionPointerUp(ByVal pointLogical As SKPoint) As Boolean
            If _disposed Then Return False
            If Not _compositionScrollState.TryPointerUpAt(_compositionScrollKeyPrefix, pointLogical) Then Return False
            SafeInvalidate()
            Return True
        End Function

        Friend Function RouteCompositionPointerLeave() As Boolean
            If _disposed Then Return False
            If Not _compositionScrollState.PointerLeave(_compositionScrollKeyPrefix) Then Return False
            SafeInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' Drops only the cache and keeps the layout and viewport. The next ApplyCompositionLayout
        ''' with the same arguments therefore does a full measure, arrange and apply. This method
        ''' itself only queues a repaint.
        ''' </summary>
        Friend Sub InvalidateCompositionLayout()
            ThrowIfDisposed()
            ResetCompositionApplyState()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Forgets the layout, removes this host's scroll entries, and then applies an empty
        ''' arrange result with an empty viewport. The applier's result becomes the caller's result.
        ''' The context passed may be Nothing if the theme cannot be obtained.
        ''' </summary>
        Private Function ClearCompositionLayout() As Boolean
            _compositionLayout = Nothing
            _compositionViewportLogical = SKRect.Empty
            ResetCompositionApplyState()
            _compositionScrollState.ClearOwner(_compositionScrollKeyPrefix)
            Dim diagnosticBag As New Composition.DRAVOLIOLayoutDiagnosticBag()
            Dim applyTarget As New Composition.DRAVOLIOLayoutApplyTarget(_controlsLayer, SKRect.Empty, EnsureContext(), AddressOf SafeInvalidate)
            Return _compositionApplier.Apply(applyTarget, New Composition.DRAVOLIOLayoutArrangeResult(), diagnosticBag)
        End Function

        ' PR-11-16 D7: LayeredBorderScene 粗滑輪 consumer（不經 ShowScrollBar；由 DRAVOLIOCompositionScrollState.RenderIndicators 繪在本畫布）.
        Private Sub RearrangeCompositionLayoutForScroll()
            ' Arranges again without measuring, reusing the last applied layout and viewport. It
            ' runs from the scroll-state callback and from pointer routing. On success the cache
            ' is refreshed and a repaint queued. On failure the cache is reset so the next
            ' ApplyCompositionLayout does a full pass. A caught exception leaves the cache as it
            ' was.
            If _compositionLayout Is Nothing OrElse _compositionViewportLogical.IsEmpty Then Return
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return
            Dim diagnosticBag As New Composition.DRAVOLIOLayoutDiagnosticBag()
            Try
                Dim sizeContext = Layout.DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(ctx)
                Dim arrangeContext As New Composition.DRAVOLIOLayoutArrangeContext(_compositionViewportLogical, sizeContext, diagnosticBag, AddressOf _compositionScrollState.GetOffset)
                Dim arrangeResult = _compositionLayout.Arrange(arrangeContext)
                ' Uses the same two-pass rule as ApplyCompositionLayout: a second arrange only
                ' when the first one's scroll requests changed offsets.
                If _compositionScrollState.ApplyRequests(If(arrangeResult Is Nothing, Nothing, arrangeResult.ScrollRequests), _compositionScrollKeyPrefix, ctx) Then
                    arrangeResult = _compositionLayout.Arrange(arrangeContext)
                    _compositionScrollState.ApplyRequests(If(arrangeResult Is Nothing, Nothing, arrangeResult.ScrollRequests), _compositionScrollKeyPrefix, ctx)
                End If
                Dim applyTarget As New Composition.DRAVOLIOLayoutApplyTarget(_controlsLayer, _compositionViewportLogical, ctx, AddressOf SafeInvalidate)
                If _compositionApplier.Apply(applyTarget, arrangeResult, diagnosticBag) AndAlso Not diagnosticBag.HasErrors Then
                    RememberCompositionApplyState(_compositionLayout, _compositionViewportLogical, ctx)
                    SafeInvalidate()
                Else
                    ResetCompositionApplyState()
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RearrangeCompositionLayoutForScroll",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    314)
            End Try
        End Sub

        ''' <summary>
        ''' Every check must pass for reuse. The layout is compared by reference, not by content, so
        ''' an equal but new layout object always triggers a full pass. DPI may differ by up to
        ''' 0.001: 1.5 against 1.5004 reuses, while 1.25 against 1.5 does not.
        ''' </summary>
        Private Function CanReuseCompositionLayout(ByVal layout As Composition.IMASLayoutNode, ByVal viewportLogical As SKRect, ByVal ctx As DRAVOLIOThemeContext) As Boolean
            If _compositionApplying Then Return False
            If Not _compositionHasAppliedState Then Return False
            If _compositionLayout Is Nothing Then Return False
            If Not ReferenceEquals(_compositionLayout, layout) Then Return False
            If Not IsSameRect(_compositionViewportLogical, viewportLogical) Then Return False
            If ctx Is Nothing Then Return False
            If _compositionAppliedThemeStamp <> ctx.ThemeStamp Then Return False
            If Math.Abs(_compositionAppliedDpi - ctx.Dpi) > 0.001F Then Return False
            ' The size profile is read from a shared service at call time. A global profile switch
            ' therefore invalidates the cache even when the theme and DPI are unchanged.
            If _compositionAppliedSizeProfileKind <> Global.Privarex.UI.Layout.DRAVOLIORuntimeSizeProfileService.CurrentKind Then Return False
            Return True
        End Function

        Private Sub RememberCompositionApplyState(ByVal layout As Composition.IMASLayoutNode, ByVal viewportLogical As SKRect, ByVal ctx As DRAVOLIOThemeContext)
            _compositionLayout = layout
            _compositionViewportLogical = viewportLogical
            ' With no context, 0 and 1.0 are stored. CanReuseCompositionLayout rejects a missing
            ' context anyway.
            _compositionAppliedThemeStamp = If(ctx Is Nothing, 0, ctx.ThemeStamp)
            _compositionAppliedDpi = If(ctx Is Nothing, 1.0F, ctx.Dpi)
            _compositionAppliedSizeProfileKind = Global.Privarex.UI.Layout.DRAVOLIORuntimeSizeProfileService.CurrentKind
            _compositionHasAppliedState = True
        End Sub

        ''' <summary>
        ''' Clearing the flag is what blocks reuse. The layout and viewport fields are deliberately
        ''' left alone here.
        ''' </summary>
        Private Sub ResetCompositionApplyState()
            _compositionHasAppliedState = False
            _compositionAppliedThemeStamp = 0
            _compositionAppliedDpi = 0.0F
            _compositionAppliedSizeProfileKind = Layout.DRAVOLIOSizeProfileKind.Default
        End Sub

        Private Shared Function IsSameRect(ByVal left As SKRect, ByVal right As SKRect) As Boolean
            ' Each edge may differ by up to 0.01 units. A Left of 10.005 against 10.0 counts as
            ' the same, while 10.02 does not.
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        ''' <summary>
        ''' Runs the full apply again with the stored layout and viewport and discards its result.
        ''' While the cache still matches, the call returns early at the reuse check.
        ''' </summary>
        Private Sub ReapplyCompositionLayout()
            If _compositionLayout Is Nothing OrElse _compositionViewportLogical.IsEmpty Then Return
            Try
                ApplyCompositionLayout(_compositionLayout, _compositionViewportLogical)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ReapplyCompositionLayout",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    370)
            End Try
        End Sub

        Friend Sub MouseMove(ByVal e As MouseEventArgs)
            If e Is Nothing Then Return
            ' Coordinates pass straight from the mouse event into SKPoint with no DPI conversion.
            ' No repaint is queued here; the controls layer calls SafeInvalidate itself through
            ' the callback given in the constructor.
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return
            _controlsLayer.MouseMove(ctx, New SKPoint(e.X, e.Y))
        End Sub

        Friend Sub MouseLeave()
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return
            _controlsLayer.MouseLeave(ctx)
            ' Unlike the other mouse handlers, leave always queues a repaint, whatever the
            ' controls layer did.
            SafeInvalidate()
        End Sub

        Friend Sub MouseDown(ByVal e As MouseEventArgs)
            If e Is Nothing Then Return
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return
            ' The MouseButtons flags value is passed as a plain integer.
            _controlsLayer.MouseDown(ctx, New SKPoint(e.X, e.Y), CInt(e.Button))
        End Sub

        Friend Sub MouseUp(ByVal e As MouseEventArgs)
            If e Is Nothing Then Return
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return
            _controlsLayer.MouseUp(ctx, New SKPoint(e.X, e.Y), CInt(e.Button))
        End Sub

        Friend Sub MouseWheel(ByVal e As MouseEventArgs)
            If e Is Nothing Then Return
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return
            _controlsLayer.MouseWheel(ctx, New SKPoint(e.X, e.Y), e.Delta)
        End Sub

        Friend Function KeyDown(ByVal e As KeyEventArgs) As Boolean
            If e Is Nothing Then Return False
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return False
            ' A repaint is queued only when a control handled the key, and the handled result is
            ' returned to the caller.
            Dim handled = _controlsLayer.KeyDown(ctx, e.KeyCode)
            If handled Then SafeInvalidate()
            Return handled
        End Function

        Friend Function KeyUp(ByVal e As KeyEventArgs) As Boolean
            If e Is Nothing Then Return False
            Dim ctx = EnsureContext()
            If ctx Is Nothing Then Return False
            Dim handled = _controlsLayer.KeyUp(ctx, e.KeyCode)
            If handled Then SafeInvalidate()
            Return handled
        End Function

        ' Render the current controls layer to a transparent RGBA bitmap and
        ' present it as the layered child's desktop composition content.
        Friend Sub Render()
            ' Silently skips the frame when the host or owner is disposed, the handle does not
            ' exist yet, or either client dimension is zero.
            If _disposed OrElse _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return
            If _owner.ClientSize.Width <= 0 OrElse _owner.ClientSize.Height <= 0 Then Return

            ' The presenter supplies the canvas and bitmap size and calls back into
            ' DrawLayeredScene.
            _presenter.Render(AddressOf DrawLayeredScene)
        End Sub

        ''' <summary>
        ''' Calls Ensure with scale 1 on every use, then reads the context. It returns Nothing after
        ''' dispose or on any exception, and every caller treats Nothing as a reason to skip.
        ''' </summary>
        Private Function EnsureContext() As DRAVOLIOThemeContext
            If _disposed Then Return Nothing
            Try
                _themeHost.Ensure(1.0F)
                Return _themeHost.TryGetContext()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "EnsureContext",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    460)
                Return Nothing
            End Try
        End Function

        Private Sub DrawLayeredScene(ByVal canvas As SKCanvas, ByVal width As Integer, ByVal height As Integer)
            ' Invalid surfaces are skipped without drawing anything.
            If canvas Is Nothing OrElse width <= 0 OrElse height <= 0 Then Return

            ' Physical-bitmap-driven theme sync. Update
            ' ThemeHost using the actual bitmap dimensions so the rendered
            ' background always matches the layered window bounds; this avoids
            ' the (width - 2*padding) DIP <-> physical-pixel round-trip drift
            ' that produced sub-pixel residue.
            _themeHost.EnsureFromSurface(width, height, width, height)
            Dim ctx = _themeHost.TryGetContext()
            ' Unlike EnsureContext, a missing context here throws rather than skipping the frame.
            ' RenderQueued and the fallback path in SafeInvalidate wrap Render in catch blocks.
            If ctx Is Nothing Then Throw New InvalidOperationException("ThemeContext is Nothing.")

            ' Layered presentation uses a premultiplied 32-bit DIB; transparency is
            ' represented by alpha = 0 and antialiased edges by partial alpha. Clear
            ' the bitmap to transparent before drawing so the OS desktop/body scene
            ' composites correctly. The embedded preview path remains unchanged.
            canvas.Clear(SKColors.Transparent)

            ' Delegates scene drawing to the BorderWindow callback so
            ' layered and preview paths share DrawStandardWindow byte-for-byte.
            _drawScene(canvas, width, height, ctx)
            ' Draw order sets stacking: controls are painted over the scene callback's output, and
            ' scroll indicators over the controls.
            _controlsLayer.Render(canvas, ctx)
            _compositionScrollState.RenderIndicators(_compositionScrollKeyPrefix, canvas, ctx)
        End Sub

        ''' <summary>
        ''' Merges repaint requests. The first call sets the flag and posts RenderQueued to the
        ''' owner's UI thread, and later calls return at once until it runs. If BeginInvoke throws,
        ''' the flag is cleared and the frame renders synchronously in place, with its own catch.
        ''' </summary>
        Private Sub SafeInvalidate()
            If _disposed OrElse _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return
            If _renderQueued Then Return
            _renderQueued = True
            Try
                _owner.BeginInvoke(New MethodInvoker(AddressOf RenderQueued))
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SafeInvalidate",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    502)
                ' Cleared before the synchronous render so that later invalidations can queue
                ' normally again.
                _renderQueued = False
                Try
                    Render()
                Catch renderEx As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                        renderEx,
                        Nothing,
                        Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "SafeInvalidate",
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                        508)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the owner's UI thread through BeginInvoke.
        ''' </summary>
        Private Sub RenderQueued()
            If _disposed OrElse _owner.IsDisposed Then Return
            ' The flag is cleared before rendering, so an invalidation raised during this render
            ' queues one more frame instead of being lost.
            _renderQueued = False
            Try
                Render()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RenderQueued",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    522)
            End Try
        End Sub

        Private Sub ThrowIfDisposed()
            ' Guards the public entry points that must not run after dispose. The pointer-routing
            ' methods return False instead.
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOLayeredSceneHost))
        End Sub

        ''' <summary>
        ''' A repeated call returns at once. Teardown runs in order: scroll entries first, then the
        ''' composition detach, then the disposed flag, then the controls layer and the theme host.
        ''' Each step has its own catch, so one failure does not skip the rest.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            Try
                _compositionScrollState.ClearOwner(_compositionScrollKeyPrefix)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    536)
            End Try
            Try
                If _compositionApplier IsNot Nothing Then
                    Dim diagnosticBag As New Composition.DRAVOLIOLayoutDiagnosticBag()
                    ' The apply target is built before _disposed is set, so EnsureContext can
                    ' still return a context. It gets no invalidate callback, so the detach queues
                    ' no repaint.
                    Dim applyTarget As New Composition.DRAVOLIOLayoutApplyTarget(_controlsLayer, SKRect.Empty, EnsureContext(), Nothing)
                    ' If the detach reports failure, the applier releases ownership anyway and the
                    ' failure is logged as diagnostic only.
                    If Not _compositionApplier.DisposeWithTarget(applyTarget, diagnosticBag) Then
                        _compositionApplier.ReleaseOwnershipAfterRootShutdownDetachFault(diagnosticBag)
                        Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(New InvalidOperationException("Layered scene Composition detach failed during dispose."),
                            "DRAVOLIOLayeredSceneHost.CompositionDisposeWithTarget", Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb", 550)
                    End If
                End If
            Catch diagnosticEx As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    diagnosticEx,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    556)
            End Try
            ' From here on, EnsureContext, SafeInvalidate, Render, RenderQueued and pointer
            ' routing all become no-ops, before the layer and theme host they rely on are
            ' disposed.
            _disposed = True
            Try
                _controlsLayer.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    564)
            End Try
            Try
                _themeHost.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    Nothing,
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "Dispose",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Layered\DRAVOLIOLayeredSceneHost.vb",
                    570)
            End Try
        End Sub
    End Class

End Namespace
