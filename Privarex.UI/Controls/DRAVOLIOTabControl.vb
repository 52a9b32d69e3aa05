' Implements a horizontally scrolling tab header that keeps a list of tab items, a selected index,
' and hover and pressed state for both the tabs and the two overflow navigation buttons. Mouse and
' keyboard handlers use the renderer's hit tests to change the selection or request scrolling. A
' selection change starts an indicator animation. Scroll requests animate the offset toward a
' clamped target, and both animations run on motion timeline runners. UpdateScrollMetrics supplies
' the scroll range and viewport width that all clamping and paging depend on, and the
' ensure-visible flag lets layout code scroll the selected tab into view. Intrinsic sizing sums
' the measured tab text widths plus padding and gaps.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
    ''' <summary>
    ''' Professional tab header with themed overflow navigation buttons and theme-consistent motion.
    ''' <para>
    ''' Presentation tab-control identity contract: owns selected tab state, tab item state, header overflow state,
    ''' presentation adapter state, and component-owned visual state. Tab item selection model remains presentation state and
    ''' does not own application domain activation or lifecycle behavior.
    ''' </para>
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTabControl
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; each constructor asserts it is
        ''' consumable, and Render passes it to the renderer on every paint.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTabControl))

        ''' <summary>
        ''' Backing store for the tabs. Only AddTab and ClearTabs change it, and callers see it only
        ''' through the read-only _itemsView.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOTabItem)
        Private ReadOnly _itemsView As IReadOnlyList(Of DRAVOLIOTabItem)
        ''' <summary>
        ''' Performs all drawing and the tab and nav-button hit tests; it is disposed together with
        ''' this control.
        ''' </summary>
        Private ReadOnly _renderer As DRAVOLIOTabRenderer

        ''' <summary>
        ''' The value -1 means no selection. Otherwise it is an index that was enabled when it was
        ''' selected, because every assignment path checks Enabled first.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' When this is not None, OnMouseMove forces _hoverIndex to -1, so a nav button and a tab
        ''' are never hovered at the same time.
        ''' </summary>
        Private _hoverNav As DRAVOLIOTabNavButtonKind = DRAVOLIOTabNavButtonKind.None
        Private _pressedNav As DRAVOLIOTabNavButtonKind = DRAVOLIOTabNavButtonKind.None

        ''' <summary>
        ''' The offset currently drawn. _targetScrollOffsetPx is where the running animation is
        ''' heading, and both stay within 0 to _maxScrollOffsetPx.
        ''' </summary>
        Private _scrollOffsetPx As Single = 0.0F
        Private _targetScrollOffsetPx As Single = 0.0F
        ''' <summary>
        ''' Captured when a scroll animation starts, so every frame interpolates from the same
        ''' starting point even as _scrollOffsetPx moves.
        ''' </summary>
        Private _scrollMotionStartPx As Single = 0.0F
        Private _maxScrollOffsetPx As Single = 0.0F
        Private _viewportWidthPx As Single = 0.0F
        ''' <summary>
        ''' Set whenever the selection changes or a click or key asks for it. Only
        ''' RequestEnsureSelectedVisible and ClearTabs clear it.
        ''' </summary>
        Private _pendingEnsureSelectedVisible As Boolean = False

        ''' <summary>
        ''' Non-Nothing only while a scroll animation is in flight. StopAnimation disposes it.
        ''' </summary>
        Private _scrollMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _selectionIndicatorRunner As DRAVOLIOMotionTimelineRunner
        Private _selectionIndicatorFromIndex As Integer = -1
        Private _selectionIndicatorToIndex As Integer = -1
        ''' <summary>
        ''' Ranges from 0 to 1, where 1 means the indicator rests on the selected tab. It is reset
        ''' to 1 whenever no motion is active.
        ''' </summary>
        Private _selectionIndicatorProgress As Single = 1.0F
        Private _hasSelectionIndicatorMotion As Boolean

        ''' <summary>
        ''' Occurs after the selected tab index changes.
        ''' </summary>
        Public Event SelectedIndexChanged As EventHandler

        ''' <summary>
        ''' Occurs after the selected tab item changes.
        ''' </summary>
        Public Event SelectedItemChanged As EventHandler

        Public Sub New()
            _contract.AssertConsumable()
            ' The view is wrapped once, so Items returns the same object every time and still
            ' reflects tabs added later.
            Me._itemsView = Me._items.AsReadOnly()
            Me._renderer = New DRAVOLIOTabRenderer(New Rendering.DRAVOLIOVisualPrimitivesPainter())
            ' Default 320 by 40 bounds give the control a usable size before any layout pass
            ' assigns one.
            Me.SetLocalLayoutBoundsInternal(New SKRect(0.0F, 0.0F, 320.0F, 40.0F))
        End Sub

        Public Shared Function Create() As DRAVOLIOTabControl
            Return New DRAVOLIOTabControl()
        End Function

        Friend Sub SetBounds(bounds As SKRect)
            Me.SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Negative sizes collapse to zero, so the rectangle never inverts. For example, (10,
            ' 5, -3, 20) becomes left 10, top 5, right 10, bottom 25.
            Me.SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        End Sub

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOTabControl
            Me.SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTabControl
            Me.SetBounds(x, y, width, height)
            Return Me
        End Function

        ''' <summary>
        ''' Fluent wrapper over AddTab that returns the control instead of the new item, so tabs can
        ''' be chained during construction.
        ''' </summary>
        Public Function WithTab(text As String, Optional key As String = "", Optional enabled As Boolean = True) As DRAVOLIOTabControl
            Me.AddTab(text, key, enabled)
            Return Me
        End Function

        Public Function WithSelectedIndex(value As Integer) As DRAVOLIOTabControl
            Me.SelectedIndex = value
            Return Me
        End Function

        ''' <summary>
        ''' Readonly tab item collection.
        ''' </summary>
        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOTabItem)
            Get
                Return Me._itemsView
            End Get
        End Property

        ''' <summary>
        ''' Currently hovered item index, or -1 when none is hovered.
        ''' </summary>
        Friend ReadOnly Property HoverIndex As Integer
            Get
                Return Me._hoverIndex
            End Get
        End Property

        ''' <summary>
        ''' Currently pressed item index, or -1 when none is pressed.
        ''' </summary>
        Public ReadOnly Property PressedIndex As Integer
            Get
                Return Me._pressedIndex
            End Get
        End Property

        ''' <summary>
        ''' Currently hovered navigation button kind.
        ''' </summary>
        Friend ReadOnly Property HoverNavButton As DRAVOLIOTabNavButtonKind
            Get
                Return Me._hoverNav
            End Get
        End Property

        ''' <summary>
        ''' Currently pressed navigation button kind.
        ''' </summary>
        Friend ReadOnly Property PressedNavButton As DRAVOLIOTabNavButtonKind
            Get
                Return Me._pressedNav
            End Get
        End Property

        ''' <summary>
        ''' Current animated horizontal scroll offset in pixels.
        ''' </summary>
        Friend ReadOnly Property ScrollOffsetPx As Single
            Get
                Return Me._scrollOffsetPx
            End Get
        End Property

        ''' <summary>
        ''' Selected tab item index.
        ''' <para>Disabled or out-of-range values resolve to -1.</para>
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return Me._selectedIndex
            End Get
            Set(value As Integer)
                ' An out-of-range or disabled index becomes -1. For example, setting 7 with three
                ' tabs clears the selection, and if it is already -1 nothing happens.
                Dim resolvedIndex As Integer = Me.NormalizeSelectableIndex(value)
                ' Returns early on no change, so repeated assignments raise no events and do not
                ' restart the indicator animation.
                If Me._selectedIndex = resolvedIndex Then Return

                Dim previousIndex As Integer = Me._selectedIndex
                ' The field is updated before the motion starts and before the events are raised,
                ' so handlers already read the new index and item.
                Me._selectedIndex = resolvedIndex
                ' Every real change flags the new tab to be scrolled into view on the next layout
                ' pass.
                Me._pendingEnsureSelectedVisible = True
                Me.StartSelectionIndicatorMotion(previousIndex, resolvedIndex)
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Currently selected tab item, or Nothing when no enabled item is selected.
        ''' </summary>
        Public ReadOnly Property SelectedItem As DRAVOLIOTabItem
            Get
                ' Guards the -1 case, so the property returns Nothing rather than throwing when
                ' nothing is selected.
                If Me._selectedIndex < 0 OrElse Me._selectedIndex >= Me._items.Count Then Return Nothing
                Return Me._items(Me._selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Appends a tab and selects it when no enabled tab is selected yet.
        ''' </summary>
        Public Function AddTab(text As String, Optional key As String = "", Optional enabled As Boolean = True) As DRAVOLIOTabItem
            Dim item As New DRAVOLIOTabItem(text, key, enabled)
            Me._items.Add(item)
            ' The first enabled tab added becomes selected. The field is written directly, so
            ' neither selection event is raised and no indicator motion starts. Adding disabled,
            ' enabled, enabled selects index 1.
            If Me._selectedIndex < 0 AndAlso enabled Then
                Me._selectedIndex = Me._items.Count - 1
                Me._pendingEnsureSelectedVisible = True
            End If

            InvalidateVisual()
            Return item
        End Function

        ''' <summary>
        ''' Clears all tab items and resets selection, hover, and pressed state.
        ''' </summary>
        Public Sub ClearTabs()
            ' Resets every piece of interaction, scroll and animation state along with the items,
            ' so no stale index can point past the now-empty list.
            Me._items.Clear()
            Me._selectedIndex = -1
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._hoverNav = DRAVOLIOTabNavButtonKind.None
            Me._pressedNav = DRAVOLIOTabNavButtonKind.None
            Me._scrollOffsetPx = 0.0F
            Me._targetScrollOffsetPx = 0.0F
            Me._maxScrollOffsetPx = 0.0F
            Me._viewportWidthPx = 0.0F
            Me._pendingEnsureSelectedVisible = False
            Me.StopAnimation()
            Me.StopSelectionIndicatorMotion()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Converts the layout context and returns the desired size produced by
        ''' MeasureIntrinsicSize under the control's current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Dim sizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return Me.GetPreferredLayoutSize(context)
        End Function

        ''' <summary>
        ''' Same path as GetPreferredLayoutSize, but it returns the minimum size of the resolved
        ''' result.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Dim sizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return Me.GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' The preferred width comes from the tab text, the minimum comes from fixed metrics, and
        ''' the maximum is unbounded in both directions. The resolver combines these with the insets
        ''' and the requested intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferred = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsDesiredSize(Me.ResolveIntrinsicTabsWidth(resolvedContext))
            Dim min = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsMinimumSize()
            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                min,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTabsContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTabsVisualOverflowInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTabsHitOverflowInset(preferred, resolvedContext.Density),
                False)
        End Function

        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return Me.MeasureIntrinsicSize(context, intent)
        End Function

        Private Function ResolveIntrinsicTabsWidth(context As DRAVOLIOSizeContext) As Single
            ' With no tabs, the fixed empty width is used, so an empty control still measures to a
            ' stable size.
            If Me._items.Count <= 0 Then Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsEmptyWidth()

            Dim total = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsHorizontalPaddingWidth()
            ' The total is padding plus each tab's width plus one gap for every tab after the
            ' first. Three tabs give padding + w0 + w1 + w2 + 2 gaps.
            For index As Integer = 0 To Me._items.Count - 1
                Dim item = Me._items(index)
                ' A Nothing entry is measured as empty text rather than being skipped, so it still
                ' takes up tab width.
                Dim text = If(item Is Nothing, String.Empty, item.Text)
                Dim textWidth = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    If(context Is Nothing, Nothing, context.IntegrationContext),
                    text,
                    Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    Single.PositiveInfinity,
                    False).Size.Width
                total += DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsItemWidth(textWidth)
                If index > 0 Then total += DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsItemGap()
            Next

            Return total
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a layout context, measurement falls back to unbounded space, default density
            ' and a scale of 1.
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            Me._renderer.Render(canvas, ctx, Me, _contract, pixelBounds)
        End Sub

        Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' Uses the hit bounds, which may include a hit overflow inset, rather than the drawn
            ' pixel bounds.
            Return Me.GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim bounds = Me.GetPixelBounds(ctx)
            ' Nav buttons are tested first and take priority, so a tab under a button is never
            ' reported as hovered.
            Dim nav = Me._renderer.HitNavButton(ctx, bounds, ptPx, Me)
            Me._hoverNav = nav

            If nav <> DRAVOLIOTabNavButtonKind.None Then
                Me._hoverIndex = -1
            Else
                Me._hoverIndex = Me._renderer.HitIndex(ctx, bounds, ptPx, Me)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the button value 1048576 starts a press. Any other button returns False,
            ' leaving the event unhandled.
            If button <> 1048576 Then Return False

            ' Focus is requested on every accepted press, so arrow and Home/End keys work right
            ' after a click.
            RequestFocus()
            Dim bounds = Me.GetPixelBounds(ctx)
            Me._pressedNav = Me._renderer.HitNavButton(ctx, bounds, ptPx, Me)
            ' A press on a nav button is always consumed and clears any tab press, so a later
            ' release cannot select a tab.
            If Me._pressedNav <> DRAVOLIOTabNavButtonKind.None Then
                Me._pressedIndex = -1
                InvalidateVisual()
                Return True
            End If

            Me._pressedIndex = Me._renderer.HitIndex(ctx, bounds, ptPx, Me)
            InvalidateVisual()
            ' Reports the event as handled only when the press landed on a tab.
            Return Me._pressedIndex >= 0
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Releasing a different button cancels any press in progress without selecting or
            ' scrolling.
            If button <> 1048576 Then
                Me._pressedIndex = -1
                Me._pressedNav = DRAVOLIOTabNavButtonKind.None
                InvalidateVisual()
                Return False
            End If

            Dim bounds = Me.GetPixelBounds(ctx)
            Dim nav = Me._renderer.HitNavButton(ctx, bounds, ptPx, Me)
            ' Click semantics: an action fires only when the release lands on the same target that
            ' was pressed. The pressed fields are cleared before acting either way.
            Dim pressedNav = Me._pressedNav
            Me._pressedNav = DRAVOLIOTabNavButtonKind.None
            If nav <> DRAVOLIOTabNavButtonKind.None AndAlso nav = pressedNav Then
                Me.ScrollByNav(nav)
                Return True
            End If

            Dim index = Me._renderer.HitIndex(ctx, bounds, ptPx, Me)
            Dim pressedItemIndex = Me._pressedIndex
            Me._pressedIndex = -1
            ' Ensure-visible is requested even if the selection did not change, so clicking the
            ' already selected, partly hidden tab still scrolls it into view.
            If index >= 0 AndAlso index = pressedItemIndex Then
                Me.SelectIndexIfEnabled(index)
                Me.EnsureSelectedVisible()
                Return True
            End If

            InvalidateVisual()
            ' A release that does not match the press still reports handled while the pointer is
            ' over a tab or a nav button.
            Return index >= 0 OrElse nav <> DRAVOLIOTabNavButtonKind.None
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Leaving the control drops hover and pending presses, so a release outside it cannot
            ' complete a click.
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._hoverNav = DRAVOLIOTabNavButtonKind.None
            Me._pressedNav = DRAVOLIOTabNavButtonKind.None
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._hoverNav = DRAVOLIOTabNavButtonKind.None
            Me._pressedNav = DRAVOLIOTabNavButtonKind.None
            ' Unlike leave or focus loss, cancel also stops the scroll animation, leaving
            ' _scrollOffsetPx wherever it was mid-flight while the target keeps its value.
            Me.StopAnimation()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Losing host focus clears pointer state but keeps the selection and scroll position.
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._hoverNav = DRAVOLIOTabNavButtonKind.None
            Me._pressedNav = DRAVOLIOTabNavButtonKind.None
            InvalidateVisual()
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            ' With no tabs, every key is left unhandled.
            If Me._items.Count <= 0 Then Return False

            Select Case keyCode
                Case Keys.Left
                    ' Moves by one enabled tab with wraparound and then requests ensure-visible so
                    ' keyboard selection never ends up off-screen.
                    Me.MoveSelection(-1)
                    Me.EnsureSelectedVisible()
                    Return True

                Case Keys.Right
                    Me.MoveSelection(1)
                    Me.EnsureSelectedVisible()
                    Return True

                Case Keys.Home
                    Me.SelectFirstEnabled()
                    Me.EnsureSelectedVisible()
                    Return True

                Case Keys.End
                    Me.SelectLastEnabled()
                    Me.EnsureSelectedVisible()
                    Return True

                Case Keys.PageUp
                    ' Paging steps from the target, not the drawn offset, so repeated presses add
                    ' up. With target 100 and step 240, PageDown aims at 340, which is then
                    ' clamped to the maximum, for example 300.
                    Me.AnimateScrollTo(Me._targetScrollOffsetPx - DRAVOLIOTabPremiumVisualPolicy.ResolveNavigationScrollStep(Me._viewportWidthPx, ResolveCurrentDpi(ctx)))
                    Return True

                Case Keys.PageDown
                    Me.AnimateScrollTo(Me._targetScrollOffsetPx + DRAVOLIOTabPremiumVisualPolicy.ResolveNavigationScrollStep(Me._viewportWidthPx, ResolveCurrentDpi(ctx)))
                    Return True

                Case Keys.Space, Keys.Enter
                    ' Only repaints. Without a selection it falls through to the final Return
                    ' False.
                    If Me._selectedIndex >= 0 Then
                        InvalidateVisual()
                        Return True
                    End If

                Case Else
                    Return False
            End Select

            Return False
        End Function

        Friend ReadOnly Property SelectionIndicatorMotionFromIndex As Integer
            Get
                Return Me._selectionIndicatorFromIndex
            End Get
        End Property

        Friend ReadOnly Property SelectionIndicatorMotionToIndex As Integer
            Get
                Return Me._selectionIndicatorToIndex
            End Get
        End Property

        Friend ReadOnly Property SelectionIndicatorMotionProgress As Single
            Get
                Return Me._selectionIndicatorProgress
            End Get
        End Property

        Friend Function IsSelectionIndicatorMotionActive() As Boolean
            ' Requires the flag, a runner and a running timeline. After completion the runner is
            ' Nothing, so this turns false even though the from and to indexes remain set.
            Return Me._hasSelectionIndicatorMotion AndAlso Me._selectionIndicatorRunner IsNot Nothing AndAlso Me._selectionIndicatorRunner.IsRunning
        End Function

        Private Sub StartSelectionIndicatorMotion(previousIndex As Integer, nextIndex As Integer)
            ' Stopping first disposes any earlier runner and resets the indexes, so a new
            ' selection during an animation restarts from the previously selected tab rather than
            ' from the indicator's drawn position.
            Me.StopSelectionIndicatorMotion()

            ' There is no motion into or out of "no selection". A first selection from -1 shows
            ' the indicator directly at full progress.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                Me._hasSelectionIndicatorMotion = False
                Me._selectionIndicatorProgress = 1.0F
                Return
            End If

            Me._selectionIndicatorFromIndex = previousIndex
            Me._selectionIndicatorToIndex = nextIndex
            Me._selectionIndicatorProgress = 0.0F
            Me._hasSelectionIndicatorMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.IndicatorMove, 0.0F, 1.0F)
            ' When the motion system declines to animate, completion runs at once and progress
            ' jumps to 1.
            If Not plan.ShouldAnimate Then
                Me.CompleteSelectionIndicatorMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints through InvalidateVisual, pushes each frame's value into
            ' progress, and clears itself on completion.
            Me._selectionIndicatorRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOTabControl.SelectedIndicator",
                plan,
                AddressOf Me.InvalidateVisual,
                AddressOf Me.ApplySelectionIndicatorMotionFrame,
                AddressOf Me.CompleteSelectionIndicatorMotionFrame,
                Nothing)
            Me._selectionIndicatorRunner.Start()
        End Sub

        Private Sub ApplySelectionIndicatorMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return

            ' Frame values are clamped before use, so easing overshoot cannot push the indicator
            ' past either tab.
            Me._selectionIndicatorProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionIndicatorMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Progress is forced to exactly 1 at completion regardless of the last frame's value.
            Me._selectionIndicatorProgress = 1.0F
            Me._hasSelectionIndicatorMotion = False
            Me._selectionIndicatorRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopSelectionIndicatorMotion()
            If Me._selectionIndicatorRunner IsNot Nothing Then
                Me._selectionIndicatorRunner.Dispose()
                Me._selectionIndicatorRunner = Nothing
            End If

            Me._hasSelectionIndicatorMotion = False
            Me._selectionIndicatorFromIndex = -1
            Me._selectionIndicatorToIndex = -1
            Me._selectionIndicatorProgress = 1.0F
        End Sub

        Friend Function ResolveSelectionIndicatorMotionRect(lay As DRAVOLIOTabLayout.Metrics) As SKRect
            ' Returns Empty whenever no motion is active or either index falls outside the
            ' laid-out rectangles; the renderer receives Empty in those cases.
            If Not Me.IsSelectionIndicatorMotionActive() Then Return SKRect.Empty
            If lay.ItemRects Is Nothing OrElse lay.ItemRects.Length <= 0 Then Return SKRect.Empty
            If Me._selectionIndicatorFromIndex < 0 OrElse Me._selectionIndicatorFromIndex >= lay.ItemRects.Length Then Return SKRect.Empty
            If Me._selectionIndicatorToIndex < 0 OrElse Me._selectionIndicatorToIndex >= lay.ItemRects.Length Then Return SKRect.Empty

            Dim fromRect = DRAVOLIOTabLayout.ComputeItemRect(lay, Me._selectionIndicatorFromIndex)
            Dim toRect = DRAVOLIOTabLayout.ComputeItemRect(lay, Me._selectionIndicatorToIndex)
            If fromRect.IsEmpty AndAlso toRect.IsEmpty Then Return SKRect.Empty
            ' If only one end has a rectangle, both ends use it, so the indicator sits still
            ' instead of sliding from an empty rectangle.
            If fromRect.IsEmpty Then fromRect = toRect
            If toRect.IsEmpty Then toRect = fromRect

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(Me._selectionIndicatorProgress)
            ' Each edge is interpolated linearly. From left 0 and right 80 to left 100 and right
            ' 200 at progress 0.5 gives left 50 and right 140.
            Return New SKRect(
                fromRect.Left + ((toRect.Left - fromRect.Left) * progress),
                fromRect.Top + ((toRect.Top - fromRect.Top) * progress),
                fromRect.Right + ((toRect.Right - fromRect.Right) * progress),
                fromRect.Bottom + ((toRect.Bottom - fromRect.Bottom) * progress))
        End Function

        Private Sub MoveSelection(delta As Integer)
            If Me._items.Count <= 0 Then Return

            ' The scan starts from the selection, or from 0 when nothing is selected. With nothing
            ' selected, Right first lands on 1 and Left first lands on the last index.
            Dim index = If(Me._selectedIndex >= 0, Me._selectedIndex, 0)
            ' At most Count steps, so the loop ends even when no tab is enabled. With four tabs, 0
            ' selected and delta -1, it picks 3, or 2 if tab 3 is disabled.
            For scanIndex As Integer = 0 To Me._items.Count - 1
                index += delta
                ' Wraps at both ends. When the selected tab is the only enabled one, the scan
                ' comes back to it and the setter does nothing.
                If index < 0 Then index = Me._items.Count - 1
                If index >= Me._items.Count Then index = 0

                If Me._items(index) IsNot Nothing AndAlso Me._items(index).Enabled Then
                    Me.SelectedIndex = index
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Assigns through SelectedIndex so events and motion fire. If no tab is enabled the
        ''' selection is left unchanged.
        ''' </summary>
        Private Sub SelectFirstEnabled()
            For index As Integer = 0 To Me._items.Count - 1
                If Me._items(index) IsNot Nothing AndAlso Me._items(index).Enabled Then
                    Me.SelectedIndex = index
                    Return
                End If
            Next
        End Sub

        Private Sub SelectLastEnabled()
            ' Mirror of SelectFirstEnabled, scanning from the end.
            For index As Integer = Me._items.Count - 1 To 0 Step -1
                If Me._items(index) IsNot Nothing AndAlso Me._items(index).Enabled Then
                    Me.SelectedIndex = index
                    Return
                End If
            Next
        End Sub

        Private Sub SelectIndexIfEnabled(index As Integer)
            ' An invalid or disabled target only repaints, which drops the pressed visual without
            ' changing the selection.
            If index < 0 OrElse index >= Me._items.Count Then
                InvalidateVisual()
                Return
            End If

            Dim item = Me._items(index)
            If item Is Nothing OrElse Not item.Enabled Then
                InvalidateVisual()
                Return
            End If

            Me.SelectedIndex = index
        End Sub

        Private Function NormalizeSelectableIndex(index As Integer) As Integer
            ' This is the single rule behind the SelectedIndex setter: the index must be in range
            ' and point to a non-Nothing, enabled item, otherwise the result is -1.
            If Me._items.Count <= 0 Then Return -1
            If index < 0 OrElse index >= Me._items.Count Then Return -1

            Dim item = Me._items(index)
            If item Is Nothing OrElse Not item.Enabled Then Return -1
            Return index
        End Function

        Private Sub ScrollByNav(kind As DRAVOLIOTabNavButtonKind)
            ' Passing Nothing makes ResolveCurrentDpi return 1, so button scrolling computes its
            ' step at unit scale, while PageUp and PageDown use the context's dpi.
            Dim step1 = DRAVOLIOTabPremiumVisualPolicy.ResolveNavigationScrollStep(Me._viewportWidthPx, ResolveCurrentDpi(Nothing))
            Select Case kind
                Case DRAVOLIOTabNavButtonKind.LeftButton
                    ' Steps from the current target, so clicks during an animation add up rather
                    ' than restarting from the drawn offset.
                    Me.AnimateScrollTo(Me._targetScrollOffsetPx - step1)

                Case DRAVOLIOTabNavButtonKind.RightButton
                    Me.AnimateScrollTo(Me._targetScrollOffsetPx + step1)
            End Select
        End Sub

        Private Sub EnsureSelectedVisible()
            ' Only raises the flag and repaints. The actual scroll happens when
            ' RequestEnsureSelectedVisible is called with a computed target.
            Me._pendingEnsureSelectedVisible = True
            InvalidateVisual()
        End Sub

        Private Sub AnimateScrollTo(targetPx As Single)
            ' The target is clamped first, so paging past either end aims exactly at 0 or at the
            ' maximum.
            Me._targetScrollOffsetPx = Me.ClampScroll(targetPx)

            ' Distances of 0.25 px or less snap instead of animating. A target of 100.2 from an
            ' offset of 100 jumps directly and stops any running animation.
            If Math.Abs(Me._targetScrollOffsetPx - Me._scrollOffsetPx) <= 0.25F Then
                Me._scrollOffsetPx = Me._targetScrollOffsetPx
                Me.StopAnimation()
                InvalidateVisual()
                Return
            End If

            Me.StopAnimation()
            ' The start point is recorded after the old runner is stopped, so an interrupted
            ' scroll continues smoothly from where it was drawn.
            Me._scrollMotionStartPx = Me._scrollOffsetPx

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            ' When animation is declined, the offset jumps to the target and no runner is created.
            If Not plan.ShouldAnimate Then
                Me._scrollOffsetPx = Me._targetScrollOffsetPx
                InvalidateVisual()
                Return
            End If

            Me._scrollMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOTabControl.TabScroll",
                plan,
                AddressOf Me.InvalidateVisual,
                AddressOf Me.ApplyScrollMotionFrame,
                AddressOf Me.CompleteScrollMotionFrame,
                Nothing)
            Me._scrollMotionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyScrollMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            ' Re-clamps each frame because UpdateScrollMetrics can shrink the maximum while the
            ' animation is still running.
            Me._scrollOffsetPx = Me.ClampScroll(Me._scrollMotionStartPx + ((Me._targetScrollOffsetPx - Me._scrollMotionStartPx) * progress))
            InvalidateVisual()
        End Sub

        Private Sub CompleteScrollMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Lands exactly on the target, which removes any drift left by eased frames.
            Me._scrollOffsetPx = Me._targetScrollOffsetPx
            Me._scrollMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopAnimation()
            ' Only the scroll runner is stopped here; the selection indicator has its own stop
            ' routine.
            If Me._scrollMotionRunner IsNot Nothing Then
                Me._scrollMotionRunner.Dispose()
                Me._scrollMotionRunner = Nothing
            End If
        End Sub

        Friend Sub UpdateScrollMetrics(maxScrollOffsetPx As Single, viewportWidthPx As Single)
            ' Negative inputs become 0. Both offsets are then re-clamped, so if content shrinks
            ' and the maximum drops from 500 to 200, an offset of 350 is pulled back to 200.
            Me._maxScrollOffsetPx = Math.Max(0.0F, maxScrollOffsetPx)
            Me._viewportWidthPx = Math.Max(0.0F, viewportWidthPx)
            Me._scrollOffsetPx = Me.ClampScroll(Me._scrollOffsetPx)
            Me._targetScrollOffsetPx = Me.ClampScroll(Me._targetScrollOffsetPx)
        End Sub

        Friend Sub RequestEnsureSelectedVisible(targetOffsetPx As Single)
            ' Clears the flag before animating, so the same request is not acted on twice.
            Me._pendingEnsureSelectedVisible = False
            Me.AnimateScrollTo(targetOffsetPx)
        End Sub

        Friend Function ConsumeEnsureSelectedVisibleRequest() As Boolean
            ' Returns the flag without clearing it; it stays set until
            ' RequestEnsureSelectedVisible or ClearTabs runs.
            Return Me._pendingEnsureSelectedVisible
        End Function

        Friend Function ClampScroll(value As Single) As Single
            ' Keeps values within 0 to _maxScrollOffsetPx. With a maximum of 300, -5 becomes 0,
            ' 350 becomes 300 and 120 stays 120.
            If value < 0.0F Then
                Return 0.0F
            ElseIf value > Me._maxScrollOffsetPx Then
                Return Me._maxScrollOffsetPx
            Else
                Return value
            End If
        End Function

        Private Shared Function ResolveCurrentDpi(ctx As DRAVOLIOThemeContext) As Single
            If ctx IsNot Nothing Then
                Dim dpi = ctx.Dpi
                ' Rejects zero, negative, NaN and infinite dpi and falls back to 1, so scroll
                ' steps are never computed from a bad scale.
                If dpi > 0.0F AndAlso Not Single.IsNaN(dpi) AndAlso Not Single.IsInfinity(dpi) Then Return dpi
            End If
            Return 1.0F
        End Function

        Public Function TryGetTooltipTextAt(clientX As Single, clientY As Single, ByRef text As String) As Boolean
            text = String.Empty
            If Me._items Is Nothing OrElse Me._items.Count = 0 Then Return False
            If Me.Host Is Nothing Then Return False

            Dim ctx As DRAVOLIOThemeContext = Nothing
            Try
                ' A failure to obtain the host context is swallowed as recoverable and treated as
                ' "no tooltip".
                ctx = Me.Host.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(TryGetTooltipTextAt), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabControl.Tooltip.vb", 28)
                ctx = Nothing
            End Try
            If ctx Is Nothing Then Return False

            Dim dpi As Single = ctx.Dpi
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            ' Client coordinates are scaled into pixel space to match the hit tests. At dpi 1.5,
            ' the point (40, 10) becomes (60, 15).
            Dim ptPx As New SKPoint(clientX * dpi, clientY * dpi)
            Dim pb = Me.GetPixelBounds(ctx)
            ' Bounds of 1 px or less in either direction are treated as not laid out, so no hit
            ' test runs against them.
            If pb.Width <= 1.0F OrElse pb.Height <= 1.0F Then Return False
            If Not pb.Contains(ptPx.X, ptPx.Y) Then Return False

            ' Nav buttons show no tab tooltip even when they overlap a tab.
            If Me._renderer.HitNavButton(ctx, pb, ptPx, Me) <> DRAVOLIOTabNavButtonKind.None Then Return False

            Dim index = Me._renderer.HitIndex(ctx, pb, ptPx, Me)
            If index < 0 OrElse index >= Me._items.Count Then Return False

            Dim item = Me._items(index)
            If item Is Nothing Then Return False

            ' A Nothing text becomes empty and surrounding whitespace is trimmed; an empty result
            ' means there is no tooltip.
            Dim t = If(item.Text, String.Empty).Trim()
            If t.Length = 0 Then Return False

            text = t
            Return True
        End Function

        Protected Overrides Sub OnDetached()
            ' Stops both animations and clears pointer state, but keeps the items, selection and
            ' scroll offset for a later reattach.
            MyBase.OnDetached()
            Me.StopAnimation()
            Me.StopSelectionIndicatorMotion()
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._hoverNav = DRAVOLIOTabNavButtonKind.None
            Me._pressedNav = DRAVOLIOTabNavButtonKind.None
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Each cleanup runs in its own Try, so the renderer is still disposed even if
                ' stopping an animation throws.
                Try
                    Me.StopAnimation()
                    Me.StopSelectionIndicatorMotion()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabControl.Lifetime.vb", 37)
                End Try
                Try
                    Me._renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabControl.Lifetime.vb", 43)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Fluent wrapper that sets the size intent used by MeasureIntrinsicSize and returns the
        ''' control for chaining.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTabControl
            MyBase.SetSize(sizeIntent)
            Return Me
        End Function

    End Class
End Namespace
