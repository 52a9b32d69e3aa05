' Lays out a region whose content may overflow vertically and routes pointer input to its scroll
' rail. ArrangeScrollableRegion measures the content. If it fits, the content is arranged in place
' and the state is deactivated. If it overflows, a scroll adapter is created lazily from the theme
' context and given the region's pixel rectangle and content height. The content is then arranged
' shifted up by the current offset, with each of its slots clipped to the content viewport.
' Pointer methods rely on the state stored by the last arrange. When the offset changes they call
' the rearrange callback so the caller arranges again; purely visual changes only invalidate.
Option Explicit On
Option Strict On

Namespace Application
''' <summary>Runtime-only inner workspace scroll shell.
''' The scroll model owns pixel offset and content extent; the application layout factory owns only logical region bounds.
''' DRAVOLIOLayout remains the sole positioning authority; scroll offset is applied by translating region bounds and clipping controls to region bounds.</summary>
Friend NotInheritable Class DRAVOLIOApplicationWorkspaceScrollState
    Implements IDisposable

    ''' <summary>
    ''' Step sizes in device-independent units, scaled by the normalized DPI before reaching the
    ''' adapter; for example 64 at DPI 1.5 gives 96 px per wheel step.
    ''' </summary>
    Private Const WHEEL_STEP_DIP As Single = 64.0F
    Private Const DRAG_STEP_DIP As Single = 48.0F
    Private Const PAGE_FRICTION As Single = 0.85F

    Private ReadOnly _rootHost As Host.DRAVOLIOSkiaRootHost
    ''' <summary>
    ''' Never null after construction, because a missing callback is replaced by a no-op.
    ''' </summary>
    Private ReadOnly _requestRearrange As System.Action
    Private _scroll As SkiaScroll.SkiaScrollAdapter
    ''' <summary>
    ''' Set only by the overflowing path of ArrangeScrollableRegion and cleared by Deactivate or
    ''' Dispose; Render, WantsPointer and pointer routing all require it.
    ''' </summary>
    Private _active As Boolean
    Private _captured As Boolean
    Private _hover As Boolean
    Private _viewportLogical As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    Private _contentViewportLogical As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    ''' <summary>
    ''' Pixel rectangle of the whole region, hit-tested against client coordinates by the pointer
    ''' methods.
    ''' </summary>
    Private _scrollHostPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    Private _contentHeightLogical As Single
    ''' <summary>
    ''' Ties the current offset to a content identity: when the next arrange brings a different key,
    ''' the offset is reset to zero first.
    ''' </summary>
    Private _scrollKey As String = String.Empty
    Private _disposed As Boolean

    Friend Sub New(ByVal rootHost As Host.DRAVOLIOSkiaRootHost, ByVal requestRearrange As System.Action)
        If rootHost Is Nothing Then Throw New System.ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
        _requestRearrange = If(requestRearrange, New System.Action(Sub()
                                                                       Return
                                                                   End Sub))
    End Sub

    Friend ReadOnly Property HasPointerCapture As Boolean
        Get
            Return _captured
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when this method did not handle the entry: it is not scroll-enabled, an
    ''' argument is missing, or no adapter could be created. True means slots were added or the
    ''' region was deliberately left empty. scrollStateChanged is only ever OR'd, so one flag can
    ''' collect changes across several regions.
    ''' </summary>
    Friend Function ArrangeScrollableRegion(ByVal entry As DRAVOLIOApplicationLayoutRegionEntry,
                                            ByVal sizeProfile As Layout.DRAVOLIOSizeProfile,
                                            ByVal integration As Layout.DRAVOLIOSizeLayoutIntegrationContext,
                                            ByVal diagnostics As Layout.DRAVOLIOSizeLayoutDiagnosticBag,
                                            ByVal engine As Layout.DRAVOLIOLayoutEngine,
                                            ByVal mergedSlots As System.Collections.Generic.IDictionary(Of Controls.DRAVOLIOControlBase, Layout.DRAVOLIOLayoutSlot),
                                            ByVal clipBounds As System.Collections.Generic.IDictionary(Of Controls.DRAVOLIOControlBase, SkiaSharp.SKRect),
                                            ByRef scrollStateChanged As Boolean) As Boolean
        If entry Is Nothing OrElse Not entry.IsVerticalScrollEnabled Then Return False
        If engine Is Nothing Then Return False
        If mergedSlots Is Nothing OrElse clipBounds Is Nothing Then Return False

        Dim logicalRegionBounds = entry.BoundsLogical
        ' A degenerate region deactivates the state and returns True without adding slots.
        If logicalRegionBounds.IsEmpty OrElse logicalRegionBounds.Width <= 1.0F OrElse logicalRegionBounds.Height <= 1.0F Then
            Deactivate()
            Return True
        End If

        Dim profile = Layout.DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim context = If(integration, Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty)
        Dim contentNode = entry.BuildNode(profile)
        If contentNode Is Nothing Then
            Deactivate()
            Return True
        End If

        Dim dpi = NormalizeDpi(_rootHost.GetDpi())
        Dim scrollHostPx = _rootHost.LogicalToPx(logicalRegionBounds)
        If scrollHostPx.IsEmpty OrElse scrollHostPx.Width <= 1.0F OrElse scrollHostPx.Height <= 1.0F Then
            Deactivate()
            Return True
        End If

        ' The first measurement uses the full region width. The 0.5 tolerance absorbs rounding:
        ' with a region height of 300, content of 300.4 fits and 300.6 overflows.
        Dim contentHeight = MeasureContentHeight(contentNode, logicalRegionBounds.Width, context, diagnostics, engine)
        Dim contentExceedsRegion = contentHeight > logicalRegionBounds.Height + 0.5F

        Dim contentViewport = logicalRegionBounds
        ' On overflow the rail policy yields a narrower content rectangle. The content is
        ' remeasured at that width, since narrower wrapping can change its height, and the
        ' overflow test is repeated, so it can now come out as fitting.
        If contentExceedsRegion Then
            Dim contentMetrics = Scroll.ScrollRailPolicy.Build(scrollHostPx, dpi)
            If Not contentMetrics.ContentRect.IsEmpty AndAlso contentMetrics.ContentRect.Width > 1.0F AndAlso contentMetrics.ContentRect.Height > 1.0F Then
                contentViewport = _rootHost.PxToLogical(contentMetrics.ContentRect)
                contentHeight = MeasureContentHeight(contentNode, contentViewport.Width, context, diagnostics, engine)
                contentExceedsRegion = contentHeight > contentViewport.Height + 0.5F
            End If
        End If
        ' When the content fits, it is arranged into the full region bounds and no clip entries
        ' are added.
        If Not contentExceedsRegion Then
            Deactivate()
            Dim fullContext = New Layout.DRAVOLIOLayoutContext(logicalRegionBounds, context, diagnostics)
            AddPlanSlots(engine.Arrange(contentNode, fullContext), mergedSlots, Nothing, clipBounds, diagnostics)
            Return True
        End If

        EnsureScrollAdapter(_rootHost.ThemeHostCore.TryGetContext())
        ' With no theme context the adapter cannot be created yet, so the region is left
        ' unarranged and the caller gets False.
        If _scroll Is Nothing Then Return False

        _scroll.UpdateThemeContext(_rootHost.ThemeHostCore.TryGetContext())
        Dim nextKey = If(entry.VerticalScrollKey, String.Empty)
        If Not String.Equals(_scrollKey, nextKey, StringComparison.Ordinal) Then
            _scroll.ScrollToOffset(0.0F)
        End If

        ' The scrollable height in pixels is never less than the host height. For example, content
        ' of 800 logical at DPI 1.25 gives 1000 px, and against a host of 375 px the result stays
        ' 1000.
        Dim scrollContentHeightPx = Math.Max(scrollHostPx.Height, contentHeight * dpi)
        Dim previousOffsetPx = _scroll.Offset
        _scroll.Update(scrollHostPx, dpi, scrollContentHeightPx)
        Dim offsetPx = _scroll.Offset
        ' The offset is read before and after Update so that any change made during Update is
        ' reported; differences up to 0.01 px are ignored.
        scrollStateChanged = scrollStateChanged OrElse Math.Abs(previousOffsetPx - offsetPx) > 0.01F
        Dim offsetLogical = offsetPx / dpi
        ' Example: with a viewport top of 100 and an offset of 250 px at DPI 1.25, the offset is
        ' 200 logical. The content is then arranged from -100 to 700 for a height of 800, and the
        ' clip hides whatever lies outside the viewport.
        Dim contentStackHeight = Math.Max(contentViewport.Height, contentHeight)
        Dim translatedRegion = New SkiaSharp.SKRect(contentViewport.Left,
                                                    contentViewport.Top - offsetLogical,
                                                    contentViewport.Right,
                                                    contentViewport.Top - offsetLogical + contentStackHeight)
        Dim translatedContext = New Layout.DRAVOLIOLayoutContext(translatedRegion, context, diagnostics)
        AddPlanSlots(engine.Arrange(contentNode, translatedContext), mergedSlots, contentViewport, clipBounds, diagnostics)

        ' These values feed the pointer methods and Render until the next arrange or Deactivate.
        _active = True
        _viewportLogical = logicalRegionBounds
        _contentViewportLogical = contentViewport
        _scrollHostPx = scrollHostPx
        _contentHeightLogical = contentStackHeight
        _scrollKey = nextKey
        Return True
    End Function

    Friend Sub Render(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As Theming.DRAVOLIOThemeContext)
        If _disposed OrElse Not _active OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse _scroll Is Nothing Then Return
        _scroll.UpdateThemeContext(ctx)
        _scroll.Draw(canvas, _hover OrElse _captured)
    End Sub

    ''' <summary>
    ''' The wheel is accepted anywhere inside the region's rectangle, but a rearrange is requested
    ''' only when the adapter reports a change.
    ''' </summary>
    Friend Function PointerWheel(ByVal clientX As Integer, ByVal clientY As Integer, ByVal delta As Integer) As Boolean
        If Not CanRouteAt(clientX, clientY, True) Then Return False
        If _scroll Is Nothing Then Return False
        Dim changed = _scroll.MouseWheel(delta, WHEEL_STEP_DIP * NormalizeDpi(_rootHost.GetDpi()))
        If changed Then RequestRearrange()
        Return changed
    End Function

    ''' <summary>
    ''' A press counts only inside the rail band at the right edge. Once the press starts, the
    ''' pointer is captured so later moves outside the region still reach the adapter.
    ''' </summary>
    Friend Function PointerDown(ByVal clientX As Integer, ByVal clientY As Integer,
                                ByVal button As System.Windows.Forms.MouseButtons) As Boolean
        If button <> System.Windows.Forms.MouseButtons.Left Then Return False
        If Not CanRouteAt(clientX, clientY, False) Then Return False
        If _scroll Is Nothing Then Return False
        Dim pt = New SkiaSharp.SKPoint(CSng(clientX), CSng(clientY))
        Dim started = _scroll.MouseDown(pt, DRAG_STEP_DIP * NormalizeDpi(_rootHost.GetDpi()), PAGE_FRICTION)
        If started Then
            _captured = True
            _hover = True
            RequestRearrange()
        End If
        Return started
    End Function

    Friend Function PointerMove(ByVal clientX As Integer, ByVal clientY As Integer) As Boolean
        If _scroll Is Nothing OrElse Not _active Then Return False
        ' When the pointer leaves an uncaptured region, hover is cleared and one repaint is
        ' requested. False lets other handlers take the pointer.
        If Not _captured AndAlso Not ContainsPx(_scrollHostPx, clientX, clientY) Then
            If _hover Then
                _hover = False
                _scroll.MouseLeave()
                _rootHost.RequestInvalidate()
            End If
            Return False
        End If
        Dim changed = _scroll.MouseMove(New SkiaSharp.SKPoint(CSng(clientX), CSng(clientY)))
        Dim previousHover = _hover
        ' Hover persists while the pointer is captured, even outside the region, so the rail keeps
        ' drawing its active look during a drag.
        _hover = _captured OrElse ContainsPx(_scrollHostPx, clientX, clientY)
        If changed Then
            RequestRearrange()
            Return True
        End If
        If previousHover <> _hover Then _rootHost.RequestInvalidate()
        ' Returns True while captured so the caller keeps routing the drag here.
        Return _captured
    End Function

    Friend Function PointerUp(ByVal clientX As Integer, ByVal clientY As Integer,
                              ByVal button As System.Windows.Forms.MouseButtons) As Boolean
        ' Any left release during capture is consumed and returns True, even when the adapter
        ' reports no change.
        If button <> System.Windows.Forms.MouseButtons.Left OrElse Not _captured Then Return False
        _captured = False
        Dim changed = False
        If _scroll IsNot Nothing Then changed = _scroll.MouseUp()
        If changed Then
            RequestRearrange()
        Else
            _rootHost.RequestInvalidate()
        End If
        Return True
    End Function

    ''' <summary>
    ''' The adapter's interaction is cancelled in every case, but a repaint and a True result happen
    ''' only if hover or capture was set.
    ''' </summary>
    Friend Function PointerLeaveOrCancel() As Boolean
        Dim wasActive = _captured OrElse _hover
        _captured = False
        _hover = False
        If _scroll IsNot Nothing Then
            _scroll.CancelInteraction()
            _scroll.MouseLeave()
        End If
        If wasActive Then _rootHost.RequestInvalidate()
        Return wasActive
    End Function

    Friend Function WantsPointer(ByVal clientX As Integer, ByVal clientY As Integer) As Boolean
        Return _active AndAlso ContainsPx(_scrollHostPx, clientX, clientY)
    End Function

    ''' <summary>
    ''' Created at most once, on the first overflowing arrange that has a theme context; the
    ''' adapter's own repaint requests go through RequestInvalidateFromScroll.
    ''' </summary>
    Private Sub EnsureScrollAdapter(ByVal ctx As Theming.DRAVOLIOThemeContext)
        If _scroll IsNot Nothing OrElse ctx Is Nothing Then Return
        _scroll = Scroll.ScrollFactory.Create(ctx,
                                              AddressOf RequestInvalidateFromScroll,
                                              10.0F,
                                              36.0F,
                                              Nothing)
    End Sub

    Private Sub RequestInvalidateFromScroll()
        If _rootHost IsNot Nothing AndAlso Not _rootHost.IsDisposed Then
            _rootHost.RequestInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Callback exceptions are reported and swallowed so that pointer handling continues normally.
    ''' </summary>
    Private Sub RequestRearrange()
        If _disposed Then Return
        Try
            _requestRearrange()
        Catch ex As System.Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                             "Application.WorkspaceScroll.Rearrange",
                                                             Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                             "RequestRearrange",
                                                             "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWorkspaceScrollState.vb",
                                                             249)
        End Try
    End Sub

    ''' <summary>
    ''' With includeViewport True the whole region counts. Otherwise only a right-edge band counts,
    ''' as wide as the larger of 13 units scaled by DPI and the rail width plus 4 px. For example,
    ''' at DPI 2 with a 10 px rail, max(26, 14) gives a 26 px band.
    ''' </summary>
    Private Function CanRouteAt(ByVal clientX As Integer, ByVal clientY As Integer, ByVal includeViewport As Boolean) As Boolean
        If _disposed OrElse Not _active OrElse _scroll Is Nothing Then Return False
        Dim x = CSng(clientX)
        Dim y = CSng(clientY)
        If includeViewport Then Return ContainsPx(_scrollHostPx, x, y)
        Dim railBandWidth = 13.0F * NormalizeDpi(_rootHost.GetDpi())
        Dim metrics = Scroll.ScrollRailPolicy.Build(_scrollHostPx, NormalizeDpi(_rootHost.GetDpi()))
        Dim railBand = Math.Max(railBandWidth, metrics.RailRect.Width + 4.0F)
        Return ContainsPx(New SkiaSharp.SKRect(_scrollHostPx.Right - railBand, _scrollHostPx.Top, _scrollHostPx.Right, _scrollHostPx.Bottom), x, y)
    End Function

    ''' <summary>
    ''' The adapter is kept alive. Clearing the key means the next activation with a non-empty key
    ''' resets the offset to zero.
    ''' </summary>
    Private Sub Deactivate()
        _active = False
        _captured = False
        _hover = False
        _viewportLogical = SkiaSharp.SKRect.Empty
        _contentViewportLogical = SkiaSharp.SKRect.Empty
        _scrollHostPx = SkiaSharp.SKRect.Empty
        _contentHeightLogical = 0.0F
        _scrollKey = String.Empty
    End Sub

    ''' <summary>
    ''' The first claim on a control wins; duplicates add an error and are skipped. Clip bounds are
    ''' written only for slots that were actually added.
    ''' </summary>
    Private Shared Sub AddPlanSlots(ByVal plan As Layout.DRAVOLIOLayoutPlan,
                                    ByVal mergedSlots As System.Collections.Generic.IDictionary(Of Controls.DRAVOLIOControlBase, Layout.DRAVOLIOLayoutSlot),
                                    ByVal clipLogical As Global.System.Nullable(Of SkiaSharp.SKRect),
                                    ByVal clipBounds As System.Collections.Generic.IDictionary(Of Controls.DRAVOLIOControlBase, SkiaSharp.SKRect),
                                    ByVal diagnostics As Layout.DRAVOLIOSizeLayoutDiagnosticBag)
        If plan Is Nothing Then Return
        For Each item In plan.Slots
            If item.Key Is Nothing OrElse item.Value Is Nothing Then Continue For
            If mergedSlots.ContainsKey(item.Key) Then
                If diagnostics IsNot Nothing Then
                    diagnostics.AddError("DRAVOLIOLayout.ApplicationSurfaceDuplicateControl",
                                         "The same control was assigned to more than one semantic application-surface region.",
                                         "Type=" & item.Key.GetType().Name)
                End If
                Continue For
            End If
            mergedSlots(item.Key) = item.Value
            If clipLogical.HasValue Then clipBounds(item.Key) = clipLogical.Value
        Next
    End Sub

    ''' <summary>
    ''' Measures against an unbounded height. A NaN, infinite or negative result becomes 0, so that
    ''' content counts as fitting.
    ''' </summary>
    Private Shared Function MeasureContentHeight(ByVal node As Layout.DRAVOLIOLayoutNode,
                                                 ByVal availableWidth As Single,
                                                 ByVal integration As Layout.DRAVOLIOSizeLayoutIntegrationContext,
                                                 ByVal diagnostics As Layout.DRAVOLIOSizeLayoutDiagnosticBag,
                                                 ByVal engine As Layout.DRAVOLIOLayoutEngine) As Single
        If node Is Nothing OrElse engine Is Nothing Then Return 0.0F
        Dim width = Math.Max(1.0F, availableWidth)
        Dim context = New Layout.DRAVOLIOLayoutContext(New SkiaSharp.SKRect(0.0F, 0.0F, width, Single.PositiveInfinity), integration, diagnostics)
        Dim size = engine.Measure(node, context)
        If Single.IsNaN(size.Height) OrElse Single.IsInfinity(size.Height) OrElse size.Height < 0.0F Then
            Return 0.0F
        End If
        Return size.Height
    End Function

    ''' <summary>
    ''' Rectangles of 1 px or less in either dimension contain no point, so after Deactivate every
    ''' hit test fails.
    ''' </summary>
    Private Shared Function ContainsPx(ByVal rect As SkiaSharp.SKRect, ByVal x As Single, ByVal y As Single) As Boolean
        If rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return False
        Return rect.Contains(x, y)
    End Function

    ''' <summary>
    ''' DPI values that are NaN, infinite or non-positive become 1, so scaling never divides by
    ''' zero.
    ''' </summary>
    Private Shared Function NormalizeDpi(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        Return value
    End Function


    ''' <summary>
    ''' Idempotent. Exceptions from disposing the adapter are reported and swallowed. Afterwards
    ''' Render and RequestRearrange do nothing and pointer methods find no adapter.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        _active = False
        _captured = False
        _hover = False
        If _scroll IsNot Nothing Then
            Try
                _scroll.Dispose()
            Catch ex As System.Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWorkspaceScrollState.vb", 329)
            End Try
            _scroll = Nothing
        End If
    End Sub

End Class
End Namespace
