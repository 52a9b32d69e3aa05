' Draws a panel-shell dialog frame and places hosted child controls inside its content area, split
' into a fixed zone and a vertically scrolling zone. Callers register children with bounds
' relative to that area. Each Render draws the shell through DRAVOLIOPanelShellDialogHost.Draw and
' stores the result first. It then builds a layout plan from that result's content rectangle and
' places every child, shifting scrollable children by the scroll adapter's offset and clipping
' them to the viewport. Pointer and wheel input reaches the scroll adapter through the
' scrollable-hosted-content members, which act only while content is taller than the viewport. A
' nested overlay child, kept last in the child layer, draws the scrollbar.
Imports Privarex.UI.Application
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Each interface member is implemented by a private forwarder that calls the Friend member of
    ''' the same name, so internal callers and interface callers share one code path.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellFloatHost
        Inherits DRAVOLIOControlBase
        Implements IMASPanelShellHostedContent
        Implements IMASPanelShellScrollableHostedContent
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract
        Implements IMASSurfaceLayoutContract
        Implements IDisposable

        ''' <summary>
        ''' Fixed children are placed against the content rectangle with no scroll offset and no
        ''' clip. Scrollable children are placed against the scroll viewport, shifted up by the
        ''' scroll offset and clipped to the viewport.
        ''' </summary>
        Private Enum ContentZone
            Fixed = 0
            Scrollable = 1
        End Enum

        ''' <summary>
        ''' Keys are the registered hosted children; the overlay is never added. Values are bounds
        ''' relative to the zone origin, and their iteration order is the order in which
        ''' LayoutContentChildren places children.
        ''' </summary>
        Private ReadOnly _contentBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()
        ''' <summary>
        ''' Written together with _contentBounds in AddContentCore and removed together with it. A
        ''' child missing here is treated as Scrollable by both ResolveContentZone and
        ''' CalculateScrollableExtentLogical.
        ''' </summary>
        Private ReadOnly _contentZones As New Dictionary(Of DRAVOLIOControlBase, ContentZone)()
        ''' <summary>
        ''' Created once in the constructor and never replaced. RemoveContent and AddContentCore
        ''' refuse to treat it as hosted content.
        ''' </summary>
        Private ReadOnly _scrollOverlay As DRAVOLIOPanelShellScrollOverlay

        ''' <summary>
        ''' Holds a private clone, so changes a caller makes to the object it passed in or got back
        ''' do not reach the drawn shell.
        ''' </summary>
        Private _shellOptions As DRAVOLIOPanelShellDialogOptions
        ''' <summary>
        ''' Starts as Empty so HitTest and ResolveCurrentContentBoundsLogical use their fallbacks
        ''' until the first Render stores a real result.
        ''' </summary>
        Private _lastPanelShellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellResult.Empty
        Private _closeHover As Boolean
        Private _closePressed As Boolean
        ''' <summary>
        ''' Created lazily by EnsureScroll on the first Render and set back to Nothing by
        ''' ResetScrollRuntime. While it is Nothing, every scroll input handler returns False.
        ''' </summary>
        Private _scroll As SkiaScrollAdapter
        ''' <summary>
        ''' Nothing means the scroll viewport is the whole content rectangle; a value is relative to
        ''' the content rectangle's top-left corner.
        ''' </summary>
        Private _scrollableAreaRelative As SKRect?
        Private _scrollableAreaGroupBoxOptions As DRAVOLIOApplicationPanelShellContentGroupBox
        Private _scrollableAreaGroupBox As DRAVOLIOGroupBox
        ''' <summary>
        ''' Scale used to create the group box and to compute its inner bounds; SafeDpiValue keeps
        ''' it positive and finite.
        ''' </summary>
        Private _scrollableAreaGroupBoxDpi As Single = 1.0F
        ''' <summary>
        ''' Values cached from the last successful layout plan; ClearLastPanelShellFloatLayoutPlan
        ''' resets them to Empty when a plan cannot be built.
        ''' </summary>
        Private _lastContentLogical As SKRect = SKRect.Empty
        Private _lastScrollViewportLogical As SKRect = SKRect.Empty
        ''' <summary>
        ''' Holds the plan's scroll host in pixels, not the full viewport. While scrolling is
        ''' needed, the scrollbar inset on the right is excluded, so pointer-down and wheel events
        ''' in that strip are rejected.
        ''' </summary>
        Private _lastScrollViewportPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Largest Bottom among scrollable children's relative bounds, from the last plan. It is
        ''' compared with the cached viewport in IsScrollRequired.
        ''' </summary>
        Private _scrollContentHeightLogical As Single
        ''' <summary>
        ''' True while the last pointer move was inside the scroll host rectangle. It is passed to
        ''' the adapter's Draw and reset when the adapter is discarded.
        ''' </summary>
        Private _isScrollbarHover As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Default options are a selection dialog. The overlay is the first child here, and
        ''' EnsureScrollOverlayLast keeps it at the end as content is added.
        ''' </summary>
        Friend Sub New()
            _shellOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog("DRAVOLIO")
            _scrollOverlay = New DRAVOLIOPanelShellScrollOverlay(Me) With {
                .Name = "DRAVOLIOPanelShellFloatScrollOverlay"
            }
            ChildLayerInternal.Add(_scrollOverlay)
        End Sub

        ''' <summary>
        ''' Both accessors clone, so reading, changing and assigning the value back is the only way
        ''' to change the options. Assigning invalidates so the next Render draws the new options.
        ''' </summary>
        Friend Property ShellOptions As DRAVOLIOPanelShellDialogOptions
            Get
                Return DRAVOLIOPanelShellDialogOptions.SafeClone(_shellOptions)
            End Get
            Set(value As DRAVOLIOPanelShellDialogOptions)
                _shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(value)
                InvalidateVisual()
            End Set
        End Property

        Public Property PanelShellDragEnabled As Boolean = True Implements IMASPanelShellHostedContent.PanelShellDragEnabled

        Public Property PanelShellCloseEnabled As Boolean = True Implements IMASPanelShellHostedContent.PanelShellCloseEnabled

        ''' <summary>
        ''' Inset applied to the left, right and bottom edges of the control before the shell is
        ''' drawn; the top uses TopVisualPadPx. Negative values are treated as zero.
        ''' </summary>
        Friend Property VisualPadPx As Single = 0.0F

        Friend Property TopVisualPadPx As Single = 0.0F

        ''' <summary>
        ''' Pixel width removed from the right of the scroll host when scrolling is needed,
        ''' converted to logical units by dpi. For example, 6 px at dpi 1.5 removes 4 logical units.
        ''' </summary>
        Friend Property ScrollbarEdgeInsetPx As Single = 6.0F

        ''' <summary>
        ''' Result stored by the most recent Render that reached the shell drawing step. Renders
        ''' skipped for a disposed host or tiny bounds leave the older result in place.
        ''' </summary>
        Friend ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult Implements IMASPanelShellHostedContent.LastPanelShellResult
            Get
                Return _lastPanelShellResult
            End Get
        End Property

        ''' <summary>
        ''' The bounds are relative to the top-left of the shell's content rectangle. Adding a child
        ''' that is already hosted replaces its bounds and zone rather than adding it twice.
        ''' </summary>
        Friend Sub AddFixedContent(child As DRAVOLIOControlBase, relativeContentBoundsLogical As SKRect)
            AddContentCore(child, relativeContentBoundsLogical, ContentZone.Fixed)
        End Sub

        ''' <summary>
        ''' The bounds are relative to the top-left of the scroll viewport. Their Bottom values
        ''' decide the scrollable extent, so the tallest child's Bottom sets the scroll range.
        ''' </summary>
        Friend Sub AddScrollableContent(child As DRAVOLIOControlBase, relativeScrollableBoundsLogical As SKRect)
            AddContentCore(child, relativeScrollableBoundsLogical, ContentZone.Scrollable)
        End Sub

        ''' <summary>
        ''' Only stores the settings; they take effect on the next SetScrollableArea call, so this
        ''' must be called first for the area to be framed.
        ''' </summary>
        Friend Sub ConfigureScrollableAreaGroupBox(options As DRAVOLIOApplicationPanelShellContentGroupBox, dpi As Single)
            _scrollableAreaGroupBoxOptions = options
            _scrollableAreaGroupBoxDpi = SafeDpiValue(dpi)
        End Sub

        ''' <summary>
        ''' Returns the rectangle actually used as the viewport. When a group box frames the area,
        ''' the box is added as fixed content over the requested rectangle and the viewport becomes
        ''' the box's inner bounds.
        ''' </summary>
        Friend Function SetScrollableArea(relativeContentBoundsLogical As SKRect) As SKRect
            Dim effectiveArea As SKRect = ResolveEffectiveScrollableArea(relativeContentBoundsLogical)

            _scrollableAreaRelative = effectiveArea
            InvalidateVisual()
            Return effectiveArea
        End Function

        ''' <summary>
        ''' Nothing and the overlay are ignored. The scrollable area and any group box stay
        ''' configured.
        ''' </summary>
        Friend Sub RemoveContent(child As DRAVOLIOControlBase)
            If child Is Nothing OrElse ReferenceEquals(child, _scrollOverlay) Then
                Return
            End If

            If HasChildLayerInternal() Then
                ChildLayerInternal.Remove(child)
            End If
            _contentBounds.Remove(child)
            _contentZones.Remove(child)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Removes every registered child, including any framing group box, from the child layer
        ''' and drops all bounds and zones. The scroll adapter is disposed, so the next Render
        ''' creates a new one. The overlay stays and is moved back to last.
        ''' </summary>
        Friend Sub ClearContent()
            If HasChildLayerInternal() Then
                For Each child In (New List(Of DRAVOLIOControlBase)(_contentBounds.Keys))
                    If child IsNot Nothing Then
                        ChildLayerInternal.Remove(child)
                    End If
                Next
            End If

            _contentBounds.Clear()
            _contentZones.Clear()
            _scrollableAreaRelative = Nothing
            ' Dropping the reference means a later SetScrollableArea creates a new group box
            ' through the options.
            _scrollableAreaGroupBox = Nothing
            ResetScrollRuntime()
            EnsureScrollOverlayLast()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Invalidates only when the hover or pressed state actually changes, so repeated pointer
        ''' moves over the close button do not force redraws.
        ''' </summary>
        Friend Sub SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean)
            If _closeHover <> isHover OrElse _closePressed <> isPressed Then
                _closeHover = isHover
                _closePressed = isPressed
                InvalidateVisual()
            End If
        End Sub

        Private Sub IMASPanelShellHostedContent_SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean) Implements IMASPanelShellHostedContent.SetPanelShellCloseButtonInteraction
            SetPanelShellCloseButtonInteraction(isHover, isPressed)
        End Sub

        ''' <summary>
        ''' The host declines every close request by returning False.
        ''' </summary>
        Public Function RequestPanelShellClose() As Boolean Implements IMASPanelShellHostedContent.RequestPanelShellClose
            Return False
        End Function

        ''' <summary>
        ''' Converts the layout context to a size context and returns the desired size for the
        ''' control's current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function GetPreferredLayoutSize_IMASLayoutParticipant(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        ''' <summary>
        ''' Same measurement as GetPreferredLayoutSize, but returns the minimum size from the
        ''' result.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function GetMinLayoutSize_IMASLayoutParticipant(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' Uses only the context's available size; the explicit-size overload of
        ''' ResolveAvailableSize gets an empty size and falls back to the context.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Return MeasureSurfaceLayout(context, ResolveAvailableSize(context), intent)
        End Function

        Private Function MeasureIntrinsicSize_IMASIntrinsicSizeContract(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' Size comes from the shared resolver for the PanelShell layout kind with fixed
        ''' characteristics. Hosted children and their bounds take no part in this measurement.
        ''' </summary>
        Friend Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim resolvedContext = EnsureSizeContext(context, availableSize)
            Dim resolvedAvailableSize = ResolveAvailableSize(resolvedContext, availableSize)
            Dim characteristics = New DRAVOLIOSurfaceLayoutCharacteristics(True, False, False, 0.0F, 0.0F, Nothing, False, Nothing)
            Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(DRAVOLIOSurfaceLayoutKind.PanelShell, resolvedContext, resolvedAvailableSize, intent, characteristics)
        End Function

        Private Function MeasureSurfaceLayout_IMASSurfaceLayoutContract(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
            Return MeasureSurfaceLayout(context, availableSize, intent)
        End Function

        ''' <summary>
        ''' A missing context is replaced with one at default density and scale 1, whose available
        ''' size is the cleaned-up availableSize.
        ''' </summary>
        Private Shared Function EnsureSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext
            If context IsNot Nothing Then
                Return context
            End If

            Return New DRAVOLIOSizeContext(ResolveAvailableSize(Nothing, availableSize), DRAVOLIOControlDensity.[Default], 1.0F, Nothing)
        End Function

        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext) As SKSize
            Return ResolveAvailableSize(context, SKSize.Empty)
        End Function

        ''' <summary>
        ''' Each axis is resolved on its own. A NaN, non-positive or negative-infinite value falls
        ''' back to the context's size; if that is also unusable, the axis becomes positive
        ''' infinity, meaning unconstrained. For example, (0, 300) with a context of (800, 600)
        ''' gives (800, 300); with no context it gives (infinity, 300).
        ''' </summary>
        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize
            Dim width = availableSize.Width
            Dim height = availableSize.Height

            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
                If context IsNot Nothing Then
                    width = context.AvailableSize.Width
                End If
            End If

            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
                If context IsNot Nothing Then
                    height = context.AvailableSize.Height
                End If
            End If

            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
                width = Single.PositiveInfinity
            End If

            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
                height = Single.PositiveInfinity
            End If

            Return New SKSize(width, height)
        End Function

        ''' <summary>
        ''' With no layout context, measurement is unconstrained on both axes at default density and
        ''' scale 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.[Default], 1.0F, Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' The order matters. EnsureScroll runs first so the plan can read the adapter's offset,
        ''' and the shell result is stored before LayoutContentChildren because the layout reads the
        ''' content rectangle from it.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            ' Bounds of 2 px or less skip drawing and layout, so children keep their previous
            ' placement.
            If pixelBounds.Width <= 2.0F OrElse pixelBounds.Height <= 2.0F Then
                Return
            End If

            EnsureScroll(ctx)

            ' Cloning the options for each draw keeps the shell drawer from changing the stored
            ' copy.
            Dim shellBounds = ResolveShellBoundsPx(pixelBounds)
            _lastPanelShellResult = DRAVOLIOPanelShellDialogHost.Draw(
                canvas,
                ctx,
                ctx.Dpi,
                shellBounds,
                DRAVOLIOPanelShellDialogOptions.SafeClone(_shellOptions),
                _closeHover,
                _closePressed)

            LayoutContentChildren(ctx)
        End Sub

        ''' <summary>
        ''' After a render, hits count only inside the drawn shell base rectangle, so the padding
        ''' around the shell is not hit. The base-class test is used until that rectangle exists.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            Dim last = _lastPanelShellResult
            If last IsNot Nothing AndAlso Not last.BaseRectPx.IsEmpty Then
                Return last.BaseRectPx.Contains(ptPx.X, ptPx.Y)
            End If

            Return MyBase.HitTest(ctx, ptPx)
        End Function

        ''' <summary>
        ''' Unlike pointer-down and wheel, the move is passed to the adapter wherever the pointer
        ''' is, as long as scrolling is needed. The hover flag is then recomputed and a redraw is
        ''' requested only when it changes.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollPointerMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If _scroll Is Nothing OrElse Not IsScrollRequired() Then
                Return False
            End If

            Dim handled = _scroll.MouseMove(ptPx)
            ' Hover is tested against the whole scroll host rectangle, not just the scrollbar.
            Dim hover = _lastScrollViewportPx.Contains(ptPx.X, ptPx.Y)
            If hover <> _isScrollbarHover Then
                _isScrollbarHover = hover
                InvalidateVisual()
            End If

            Return handled
        End Function

        Private Function TryHandlePanelShellScrollPointerMove_IMASPanelShellScrollableHostedContent(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollPointerMove
            Return TryHandlePanelShellScrollPointerMove(ctx, ptPx)
        End Function

        ''' <summary>
        ''' Accepts only the left button, and only inside the scroll host pixel rectangle, with one
        ''' scroll step as the step size.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollPointerDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
            If button <> System.Windows.Forms.MouseButtons.Left OrElse _scroll Is Nothing OrElse Not IsScrollRequired() Then
                Return False
            End If

            If Not _lastScrollViewportPx.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            Return _scroll.MouseDown(ptPx, ScrollStepPx(ctx), 0.92F)
        End Function

        Private Function TryHandlePanelShellScrollPointerDown_IMASPanelShellScrollableHostedContent(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollPointerDown
            Return TryHandlePanelShellScrollPointerDown(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' Passed to the adapter whenever one exists, with no button, position or scroll-needed
        ''' check. This differs from pointer-down, which filters on all three.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollPointerUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
            If _scroll Is Nothing Then
                Return False
            End If

            Return _scroll.MouseUp()
        End Function

        Private Function TryHandlePanelShellScrollPointerUp_IMASPanelShellScrollableHostedContent(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollPointerUp
            Return TryHandlePanelShellScrollPointerUp(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' The wheel scrolls only while scrolling is needed and the pointer is inside the scroll
        ''' host; the step size scales with dpi.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
            If _scroll Is Nothing OrElse Not IsScrollRequired() Then
                Return False
            End If

            If Not _lastScrollViewportPx.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            Return _scroll.MouseWheel(delta, ScrollStepPx(ctx))
        End Function

        Private Function TryHandlePanelShellScrollWheel_IMASPanelShellScrollableHostedContent(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollWheel
            Return TryHandlePanelShellScrollWheel(ctx, ptPx, delta)
        End Function

        Public Sub CancelPanelShellScrollInteraction() Implements IMASPanelShellScrollableHostedContent.CancelPanelShellScrollInteraction
            If _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If
        End Sub

        ''' <summary>
        ''' Called from the overlay's Render. It draws nothing until a layout plan has found content
        ''' taller than the viewport.
        ''' </summary>
        Friend Sub DrawScrollOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
            If _scroll Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse Not IsScrollRequired() Then
                Return
            End If

            _scroll.Draw(canvas, _isScrollbarHover)
        End Sub

        ''' <summary>
        ''' Cancels any scroll interaction in progress once the control leaves its parent.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            CancelPanelShellScrollInteraction()
        End Sub

        ''' <summary>
        ''' Releases only the scroll adapter; hosted children are not disposed. After this, Render
        ''' returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            ResetScrollRuntime()
        End Sub

        ''' <summary>
        ''' Returns the requested rectangle unchanged when framing is off or the rectangle is too
        ''' small. Otherwise the group box is added over the requested rectangle and its inner
        ''' bounds are returned, falling back to the requested rectangle if those are unusable. In
        ''' that fallback the group box stays added.
        ''' </summary>
        Private Function ResolveEffectiveScrollableArea(relativeContentBoundsLogical As SKRect) As SKRect
            If Not ShouldFrameScrollableArea() Then
                Return relativeContentBoundsLogical
            End If

            If Not IsUsableBounds(relativeContentBoundsLogical) Then
                Return relativeContentBoundsLogical
            End If

            EnsureScrollableAreaGroupBox(relativeContentBoundsLogical)

            Dim innerBounds = _scrollableAreaGroupBoxOptions.ResolveInnerContentBoundsLogical(
                relativeContentBoundsLogical,
                _scrollableAreaGroupBoxDpi)

            If Not IsUsableBounds(innerBounds) Then
                Return relativeContentBoundsLogical
            End If

            Return innerBounds
        End Function

        ''' <summary>
        ''' Framing applies only when options exist, are enabled and target the scrollable area.
        ''' </summary>
        Private Function ShouldFrameScrollableArea() As Boolean
            If _scrollableAreaGroupBoxOptions Is Nothing OrElse Not _scrollableAreaGroupBoxOptions.Enabled Then
                Return False
            End If

            Return _scrollableAreaGroupBoxOptions.Placement = DRAVOLIOApplicationPanelShellContentGroupBox.PlacementKind.ScrollableArea
        End Function

        ''' <summary>
        ''' The group box is created once and reused. Each call passes it through AddContentCore,
        ''' which updates its bounds to the newly requested area. When the host has no Name, a
        ''' default prefix is used for the box's name.
        ''' </summary>
        Private Sub EnsureScrollableAreaGroupBox(relativeBoundsLogical As SKRect)
            If _scrollableAreaGroupBoxOptions Is Nothing Then
                Return
            End If

            If _scrollableAreaGroupBox Is Nothing Then
                _scrollableAreaGroupBox = _scrollableAreaGroupBoxOptions.CreateControl(_scrollableAreaGroupBoxDpi)
                _scrollableAreaGroupBox.Name = (If(Name, "DRAVOLIOPanelShell") & "_ScrollableAreaGroupBox")
            End If

            AddContentCore(_scrollableAreaGroupBox, relativeBoundsLogical, ContentZone.Fixed)
        End Sub

        ''' <summary>
        ''' Throws for Nothing and ignores the overlay. Removing the child before adding it means a
        ''' re-added child moves to the end of the child layer without appearing twice.
        ''' </summary>
        Private Sub AddContentCore(child As DRAVOLIOControlBase, relativeBoundsLogical As SKRect, zone As ContentZone)
            If child Is Nothing Then
                Throw New ArgumentNullException(NameOf(child))
            End If

            If ReferenceEquals(child, _scrollOverlay) Then
                Return
            End If

            _contentBounds(child) = relativeBoundsLogical
            _contentZones(child) = zone
            If HasChildLayerInternal() Then
                ChildLayerInternal.Remove(child)
            End If
            ChildLayerInternal.Add(child)
            ' Any new child would otherwise follow the overlay, so the overlay is moved back to
            ' the end after each addition.
            EnsureScrollOverlayLast()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The overlay is removed and added again so it sits after every hosted child.
        ''' </summary>
        Private Sub EnsureScrollOverlayLast()
            If HasChildLayerInternal() AndAlso _scrollOverlay IsNot Nothing Then
                ChildLayerInternal.Remove(_scrollOverlay)
                ChildLayerInternal.Add(_scrollOverlay)
            End If
        End Sub

        ''' <summary>
        ''' For example, pixel bounds (0, 0, 400, 300) with VisualPadPx 8 and TopVisualPadPx 20 give
        ''' (8, 20, 392, 292). If the padding leaves 1 px or less on either axis, the unpadded
        ''' bounds are used.
        ''' </summary>
        Private Function ResolveShellBoundsPx(pixelBounds As SKRect) As SKRect
            Dim sidePad = Math.Max(0.0F, VisualPadPx)
            Dim topPad = Math.Max(0.0F, TopVisualPadPx)
            Dim shellBounds = New SKRect(
                pixelBounds.Left + sidePad,
                pixelBounds.Top + topPad,
                pixelBounds.Right - sidePad,
                pixelBounds.Bottom - sidePad)

            If shellBounds.Width <= 1.0F OrElse shellBounds.Height <= 1.0F Then
                Return pixelBounds
            End If

            Return shellBounds
        End Function

        ''' <summary>
        ''' If no valid plan can be built, the cached geometry is cleared so scroll input is
        ''' refused, and children keep their previous placement.
        ''' </summary>
        Private Sub LayoutContentChildren(ctx As DRAVOLIOThemeContext)
            If ctx Is Nothing Then
                Return
            End If

            Dim plan = New PanelShellFloatLayoutPlan()
            If Not TryBuildPanelShellFloatLayoutPlan(ctx, plan) Then
                ClearLastPanelShellFloatLayoutPlan()
                Return
            End If

            _lastContentLogical = plan.ContentBoundsLogical
            _lastScrollViewportLogical = plan.ScrollViewportLogical
            _lastScrollViewportPx = plan.ScrollHostPx
            _scrollContentHeightLogical = plan.ScrollContentHeightLogical

            If _scroll IsNot Nothing Then
                ' The adapter works in pixels, so content height is scaled by dpi. For example,
                ' 500 logical units at dpi 1.5 give 750 px.
                _scroll.Update(plan.ScrollHostPx, plan.Dpi, plan.ScrollContentHeightLogical * plan.Dpi)
            End If

            For Each pair In _contentBounds
                Dim child = pair.Key
                If child Is Nothing Then
                    Continue For
                End If

                If ResolveContentZone(child) = ContentZone.Fixed Then
                    SetChildBoundsFromPlan(child, plan.ContentBoundsLogical, pair.Value, 0.0F, Nothing)
                Else
                    ' The clip is the full viewport rather than the narrower scroll host, so
                    ' scrollable children may extend under the scrollbar strip.
                    SetChildBoundsFromPlan(child, plan.ScrollViewportLogical, pair.Value, plan.ScrollOffsetLogical, plan.ScrollViewportLogical)
                End If
            Next

            ' The overlay covers the full viewport and is clipped to it.
            _scrollOverlay.SetLayoutPlacementInternal(plan.ScrollViewportLogical, plan.ScrollViewportLogical)
        End Sub

        ''' <summary>
        ''' Geometry for one layout pass. Rectangles are in logical units unless named Px, and the
        ''' default value is empty, which fails IsValid.
        ''' </summary>
        Private Structure PanelShellFloatLayoutPlan
            Friend ReadOnly ContentBoundsLogical As SKRect
            Friend ReadOnly ScrollViewportLogical As SKRect
            Friend ReadOnly ScrollHostLogical As SKRect
            Friend ReadOnly ScrollHostPx As SKRect
            Friend ReadOnly ScrollContentHeightLogical As Single
            Friend ReadOnly ScrollOffsetLogical As Single
            Friend ReadOnly Dpi As Single

            Friend Sub New(contentBoundsValue As SKRect, scrollViewportValue As SKRect, scrollHostValue As SKRect, scrollHostPxValue As SKRect, scrollContentHeightValue As Single, scrollOffsetValue As Single, dpiValue As Single)
                ContentBoundsLogical = contentBoundsValue
                ScrollViewportLogical = scrollViewportValue
                ScrollHostLogical = scrollHostValue
                ScrollHostPx = scrollHostPxValue
                ScrollContentHeightLogical = scrollContentHeightValue
                ScrollOffsetLogical = scrollOffsetValue
                Dpi = dpiValue
            End Sub

            ''' <summary>
            ''' Every rectangle must be larger than half a unit on both axes, and dpi must be
            ''' positive and finite.
            ''' </summary>
            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return Not ContentBoundsLogical.IsEmpty AndAlso
                        ContentBoundsLogical.Width > 0.5F AndAlso
                        ContentBoundsLogical.Height > 0.5F AndAlso
                        Not ScrollViewportLogical.IsEmpty AndAlso
                        ScrollViewportLogical.Width > 0.5F AndAlso
                        ScrollViewportLogical.Height > 0.5F AndAlso
                        Not ScrollHostPx.IsEmpty AndAlso
                        ScrollHostPx.Width > 0.5F AndAlso
                        ScrollHostPx.Height > 0.5F AndAlso
                        Dpi > 0.0F AndAlso
                        Not Single.IsNaN(Dpi) AndAlso
                        Not Single.IsInfinity(Dpi)
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Derives content bounds, then the viewport, the scroll extent, whether scrolling is
        ''' needed and the scroll host. It stops at the first unusable rectangle. plan is reset
        ''' first, so callers get an empty plan on every False return.
        ''' </summary>
        Private Function TryBuildPanelShellFloatLayoutPlan(ctx As DRAVOLIOThemeContext, ByRef plan As PanelShellFloatLayoutPlan) As Boolean
            plan = New PanelShellFloatLayoutPlan()

            If ctx Is Nothing Then
                Return False
            End If

            Dim contentBoundsLogical = ResolveCurrentContentBoundsLogical(ctx)
            If Not IsUsableBounds(contentBoundsLogical) Then
                Return False
            End If

            Dim scrollViewportLogical = ResolveScrollViewportLogical(contentBoundsLogical)
            If Not IsUsableBounds(scrollViewportLogical) Then
                Return False
            End If

            Dim dpi = SafeDpi(ctx)
            Dim scrollContentHeightLogical = CalculateScrollableExtentLogical()
            Dim requiresScroll = ShouldRequireScroll(scrollContentHeightLogical, scrollViewportLogical)
            Dim scrollHostLogical = ResolveScrollHostLogical(scrollViewportLogical, requiresScroll, dpi)
            If Not IsUsableBounds(scrollHostLogical) Then
                Return False
            End If

            Dim scrollOffsetLogical As Single = 0.0F
            If _scroll IsNot Nothing Then
                ' The adapter offset is in pixels. For example, 90 px at dpi 1.5 gives 60 logical
                ' units.
                scrollOffsetLogical = _scroll.Offset / dpi
            End If

            plan = New PanelShellFloatLayoutPlan(
                contentBoundsLogical,
                scrollViewportLogical,
                scrollHostLogical,
                ToPx(scrollHostLogical, dpi),
                scrollContentHeightLogical,
                scrollOffsetLogical,
                dpi)
            Return plan.IsValid
        End Function

        Private Sub ClearLastPanelShellFloatLayoutPlan()
            _lastContentLogical = SKRect.Empty
            _lastScrollViewportLogical = SKRect.Empty
            _lastScrollViewportPx = SKRect.Empty
            _scrollContentHeightLogical = 0.0F
        End Sub

        ''' <summary>
        ''' Children without a recorded zone are treated as scrollable.
        ''' </summary>
        Private Function ResolveContentZone(child As DRAVOLIOControlBase) As ContentZone
            If child Is Nothing Then
                Return ContentZone.Scrollable
            End If

            If _contentZones.ContainsKey(child) Then
                Return _contentZones(child)
            End If

            Return ContentZone.Scrollable
        End Function

        ''' <summary>
        ''' The right edge moves left by the inset but never past the left edge. For example, a
        ''' viewport from 0 to 300 with a 6 px inset at dpi 2 becomes 0 to 297.
        ''' </summary>
        Private Function ResolveScrollHostLogical(scrollViewportLogical As SKRect, requiresScroll As Boolean, dpi As Single) As SKRect
            Dim scrollHostLogical = scrollViewportLogical

            If requiresScroll Then
                Dim scrollbarEdgeInsetLogical = Math.Max(0.0F, ScrollbarEdgeInsetPx) / dpi
                scrollHostLogical.Right = Math.Max(scrollHostLogical.Left, scrollHostLogical.Right - scrollbarEdgeInsetLogical)
            End If

            Return scrollHostLogical
        End Function

        ''' <summary>
        ''' A half-unit tolerance keeps rounding from turning scrolling on. For a viewport 200 high,
        ''' content of 200.4 does not scroll but 201 does.
        ''' </summary>
        Private Shared Function ShouldRequireScroll(contentHeightLogical As Single, viewportLogical As SKRect) As Boolean
            If viewportLogical.IsEmpty Then
                Return False
            End If

            Return contentHeightLogical > viewportLogical.Height + 0.5F
        End Function

        ''' <summary>
        ''' For example, a viewport top of 50, a relative top of 120 and an offset of 60 give a
        ''' child top of 110. Fixed children pass offset 0 and no clip.
        ''' </summary>
        Private Sub SetChildBoundsFromPlan(child As DRAVOLIOControlBase, originLogical As SKRect, relativeBoundsLogical As SKRect, offsetLogical As Single, clipLogical As SKRect?)
            If child Is Nothing Then
                Return
            End If

            Dim childBoundsLogical = New SKRect(
                originLogical.Left + relativeBoundsLogical.Left,
                originLogical.Top + relativeBoundsLogical.Top - offsetLogical,
                originLogical.Left + relativeBoundsLogical.Right,
                originLogical.Top + relativeBoundsLogical.Bottom - offsetLogical)

            child.SetLayoutPlacementInternal(childBoundsLogical, clipLogical)
        End Sub

        ''' <summary>
        ''' Rectangles are rejected when empty or no more than half a unit wide or tall.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 0.5F AndAlso bounds.Height > 0.5F
        End Function

        ''' <summary>
        ''' Each edge of the relative area is clamped into the content size before being offset by
        ''' the content origin. For example, content (10, 40, 410, 340) with area (0, 20, 400, 500)
        ''' gives (10, 60, 410, 340). If clamping collapses the area, the whole content rectangle is
        ''' used.
        ''' </summary>
        Private Function ResolveScrollViewportLogical(contentLogical As SKRect) As SKRect
            If contentLogical.IsEmpty Then
                Return contentLogical
            End If

            If Not _scrollableAreaRelative.HasValue Then
                Return contentLogical
            End If

            Dim relativeArea = _scrollableAreaRelative.Value
            Dim left = contentLogical.Left + Clamp(relativeArea.Left, 0.0F, contentLogical.Width)
            Dim top = contentLogical.Top + Clamp(relativeArea.Top, 0.0F, contentLogical.Height)
            Dim right = contentLogical.Left + Clamp(relativeArea.Right, 0.0F, contentLogical.Width)
            Dim bottom = contentLogical.Top + Clamp(relativeArea.Bottom, 0.0F, contentLogical.Height)

            If right <= left OrElse bottom <= top Then
                Return contentLogical
            End If

            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Extent is the largest Bottom among scrollable children, measured from the viewport top,
        ''' so a child's top gap counts toward the height. With no scrollable children, or only
        ''' negative Bottoms, the result is 0.
        ''' </summary>
        Private Function CalculateScrollableExtentLogical() As Single
            Dim extent As Single = 0.0F
            For Each pair In _contentBounds
                Dim zone As ContentZone = ContentZone.Scrollable
                If _contentZones.ContainsKey(pair.Key) Then
                    zone = _contentZones(pair.Key)
                End If
                If zone = ContentZone.Scrollable AndAlso pair.Value.Bottom > extent Then
                    extent = pair.Value.Bottom
                End If
            Next

            Return Math.Max(0.0F, extent)
        End Function

        ''' <summary>
        ''' Converts the shell's pixel content rectangle to logical units by dividing by dpi. The
        ''' control's own logical bounds are used until the shell has reported a content rectangle.
        ''' </summary>
        Private Function ResolveCurrentContentBoundsLogical(ctx As DRAVOLIOThemeContext) As SKRect
            Dim last = _lastPanelShellResult
            If last Is Nothing OrElse last.ContentRectPx.IsEmpty Then
                Return BoundsLogical
            End If

            Dim dpi = SafeDpi(ctx)
            Return New SKRect(
                last.ContentRectPx.Left / dpi,
                last.ContentRectPx.Top / dpi,
                last.ContentRectPx.Right / dpi,
                last.ContentRectPx.Bottom / dpi)
        End Function

        ''' <summary>
        ''' The first call creates the adapter, wired to request a redraw of this control; later
        ''' calls only pass in the new theme context.
        ''' </summary>
        Private Sub EnsureScroll(ctx As DRAVOLIOThemeContext)
            If ctx Is Nothing Then
                Return
            End If

            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F, Nothing)
                Return
            End If

            _scroll.UpdateThemeContext(ctx)
        End Sub

        ''' <summary>
        ''' Exceptions from disposing the adapter are handed to the silencer rather than thrown, so
        ''' ClearContent and Dispose always finish. Hover is cleared along with the adapter.
        ''' </summary>
        Private Sub ResetScrollRuntime()
            If _scroll IsNot Nothing Then
                Try
                    _scroll.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOPanelShellFloatHost.ResetScrollRuntime", "ResetScrollRuntime")
                End Try
                _scroll = Nothing
                _isScrollbarHover = False
            End If
        End Sub

        ''' <summary>
        ''' Uses the values cached by the last layout plan, so input handling follows the most
        ''' recently rendered layout.
        ''' </summary>
        Private Function IsScrollRequired() As Boolean
            Return ShouldRequireScroll(_scrollContentHeightLogical, _lastScrollViewportLogical)
        End Function

        ''' <summary>
        ''' One step is 42 logical units in pixels; for example, 84 px at dpi 2.
        ''' </summary>
        Private Function ScrollStepPx(ctx As DRAVOLIOThemeContext) As Single
            Return 42.0F * SafeDpi(ctx)
        End Function

        Private Shared Function SafeDpi(ctx As DRAVOLIOThemeContext) As Single
            Return SafeDpiValue(If(ctx Is Nothing, 1.0F, ctx.Dpi))
        End Function

        ''' <summary>
        ''' Zero, negative, NaN and infinite values all become 1, so divisions by dpi never divide
        ''' by zero.
        ''' </summary>
        Private Shared Function SafeDpiValue(value As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Scales every edge by dpi, giving pixels in the same coordinate space as the shell
        ''' result's content rectangle.
        ''' </summary>
        Private Shared Function ToPx(logical As SKRect, dpi As Single) As SKRect
            Return New SKRect(
                logical.Left * dpi,
                logical.Top * dpi,
                logical.Right * dpi,
                logical.Bottom * dpi)
        End Function

        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        ''' <summary>
        ''' These fluent helpers hide the base versions so chained calls keep this host's type.
        ''' </summary>
        Friend Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPanelShellFloatHost
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Shadows Function WithDefaultSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.[Default])
            Return Me
        End Function

        Friend Shadows Function WithCompactSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Shadows Function WithLargeSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Shadows Function WithFillWidthSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Shadows Function WithHugContentSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

        ''' <summary>
        ''' Zero-logic child that hands its drawing to the owner's DrawScrollOverlay. It refuses hit
        ''' testing and both kinds of focus, so it never takes pointer or keyboard input from the
        ''' content it covers.
        ''' </summary>
        Friend NotInheritable Class DRAVOLIOPanelShellScrollOverlay
            Inherits DRAVOLIOControlBase

            Private ReadOnly _owner As DRAVOLIOPanelShellFloatHost

            Friend Sub New(owner As DRAVOLIOPanelShellFloatHost)
                _owner = owner
            End Sub

            Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
                If _owner IsNot Nothing Then
                    _owner.DrawScrollOverlay(canvas, ctx)
                End If
            End Sub

            Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
                Return False
            End Function

            Protected Overrides Function WantsKeyboardFocus() As Boolean
                Return False
            End Function

            Protected Overrides Function WantsPointerFocus() As Boolean
                Return False
            End Function

            Friend Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOPanelShellScrollOverlay
                SetSize(sizeIntent)
                Return Me
            End Function

            Friend Shadows Function WithDefaultSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.[Default])
                Return Me
            End Function

            Friend Shadows Function WithCompactSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.Compact)
                Return Me
            End Function

            Friend Shadows Function WithLargeSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.Large)
                Return Me
            End Function

            Friend Shadows Function WithFillWidthSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.FillWidth)
                Return Me
            End Function

            Friend Shadows Function WithHugContentSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.HugContent)
                Return Me
            End Function
        End Class
    End Class
End Namespace
