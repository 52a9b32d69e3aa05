' Implements a single-selection list box of strings drawn with SkiaSharp, with a builder-style API
' layered over the item and selection members. Item changes bump a revision counter and request a
' redraw. Render then rebuilds the layout plan, configures the linear virtualization coordinator
' with the row height, passes the resulting extent to the scroll adapter and draws only the
' realized rows. Mouse, wheel and keyboard handlers use the rectangles and row height cached by
' the previous render, so input that arrives before the first render resolves no row. Every
' selection change goes through SelectedIndex, which scrolls the row into view, starts a slide
' animation and raises SelectionChanged.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Layout
Imports Privarex.UI.Composition
Imports Privarex.UI.Rendering
Imports Privarex.UI.Architecture
Imports Privarex.UI.Scroll
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Performance
Imports Privarex.UI.Controls
Imports Privarex.UI.Virtualization

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOListBox
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract, IMASScrollContentSizeContract, IMASLayoutParticipant

        ''' <summary>
        ''' Both contracts are resolved once when the type initializes. The row contract drives row
        ''' metrics and painting, and the list box contract drives shell radius and shadow.
        ''' </summary>
        Private Shared ReadOnly _rowContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(ListRendering.DRAVOLIOListRowContract))

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListBox))

        Public Sub New()
            ' The view wraps the live list, so Items reflects every later add, remove and clear.
            Me._itemsView = Me._items.AsReadOnly()
        End Sub

        Public Event SelectionChanged As EventHandler

        Public ReadOnly Property Items As IReadOnlyList(Of String)
            Get
                Return Me._itemsView
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return Me._items.Count
            End Get
        End Property

        ''' <summary>
        ''' Any value outside 0..Count-1 becomes -1, so setting 7 on a three-item list clears the
        ''' selection. Nothing happens and no event fires when the normalized value equals the
        ''' current one.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return Me._selectedIndex
            End Get
            Set(value As Integer)
                Dim normalized As Integer = Me.NormalizeIndex(value)
                If Me._selectedIndex <> normalized Then
                    Dim previous As Integer = Me._selectedIndex
                    Me._selectedIndex = normalized
                    ' Scrolling into view only takes effect once a render has created the scroll
                    ' adapter.
                    Me.EnsureSelectionVisible()
                    Me.StartSelectionMotion(previous, normalized)
                    Me.InvalidateVisual()
                    RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public ReadOnly Property SelectedItem As String
            Get
                If Me._selectedIndex >= 0 AndAlso Me._selectedIndex < Me._items.Count Then
                    ' The If guards against a stored null, although AddItem and AddItems already
                    ' replace null with an empty string.
                    Return If(Me._items(Me._selectedIndex), String.Empty)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                Return Me.SelectedItem
            End Get
        End Property

        Public Sub AddItem(text As String)
            ' Null text is stored as an empty string, so painting and measuring never see null.
            Me._items.Add(If(text, String.Empty))
            Me.MarkItemCollectionChanged()
            Me.InvalidateVisual()
        End Sub

        Public Sub AddItems(items As IEnumerable(Of String))
            ' A null sequence is ignored. For a real sequence the revision is bumped once for the
            ' whole batch, not once per item.
            If items Is Nothing Then
                Return
            End If
            For Each item As String In items
                Me._items.Add(If(item, String.Empty))
            Next
            Me.MarkItemCollectionChanged()
            Me.InvalidateVisual()
        End Sub

        Public Sub ClearItems()
            ' Captured before the reset so SelectionChanged fires only when a selection was
            ' actually lost.
            Dim hadSelection As Boolean = Me._selectedIndex <> -1
            Me._items.Clear()
            Me.MarkItemCollectionChanged()
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._selectedIndex = -1
            Me._isOverScrollbar = False
            Me.StopSelectionMotion()
            ' Dropping the cached geometry and plan makes hit-testing return -1 until the next
            ' render rebuilds them.
            Me._lastHost = SKRect.Empty
            Me._lastContent = SKRect.Empty
            Me._lastVirtualizationPlan = Nothing
            If Me._scroll IsNot Nothing Then
                ' Any drag or repeat in progress on the scrollbar is cancelled so it does not
                ' continue against the old item set.
                Me._scroll.CancelInteraction()
            End If

            Me.InvalidateVisual()
            If hadSelection Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Function RemoveAt(index As Integer) As Boolean
            ' Returns False without any change for an out-of-range index.
            If index < 0 OrElse index >= Me._items.Count Then
                Return False
            End If
            Dim hadSelectionBefore As Boolean = False
            Me._items.RemoveAt(index)
            Me.MarkItemCollectionChanged()
            ' Any running slide is stopped because its from and to indices may now refer to
            ' different rows.
            Me.StopSelectionMotion()
            ' The selected, hover and pressed indices are each kept on the same item. Removing
            ' index 2 clears a selection at 2 and turns a selection at 5 into 4, while a selection
            ' at 1 stays. SelectionChanged fires in both the cleared and the shifted case, since
            ' SelectedIndex changed either way.
            If Me._selectedIndex = index Then
                Me._selectedIndex = -1
                hadSelectionBefore = True
            ElseIf Me._selectedIndex > index Then
                Me._selectedIndex -= 1
                hadSelectionBefore = True
            End If

            If Me._hoverIndex = index Then
                Me._hoverIndex = -1
            ElseIf Me._hoverIndex > index Then
                Me._hoverIndex -= 1
            End If
            If Me._pressedIndex = index Then
                Me._pressedIndex = -1
            ElseIf Me._pressedIndex > index Then
                Me._pressedIndex -= 1
            End If
            Me.EnsureSelectionVisible()
            Me.InvalidateVisual()
            If hadSelectionBefore Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If

            Return True
        End Function

        Public Sub SelectFirst()
            ' Goes through SelectedIndex so scrolling, animation and the event happen as for any
            ' selection change. On an empty list it clears the selection.
            If Me._items.Count <= 0 Then
                Me.SelectedIndex = -1
            Else
                Me.SelectedIndex = 0
            End If
        End Sub

        Public Sub SelectNone()
            Me.SelectedIndex = -1
        End Sub

        Public Shared Function Create() As DRAVOLIOListBox
            Return New DRAVOLIOListBox()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOListBox
            Return DRAVOLIOListBox.Create()
        End Function

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOListBox
            Me.SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOListBox
            Return Me.SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOListBox
            ' A negative width or height is clamped to zero, so the rectangle never inverts.
            Me.SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithItems(items As IEnumerable(Of String)) As DRAVOLIOListBox
            ' ClearItems may raise SelectionChanged before the new items are added.
            Me.ClearItems()
            Me.AddItems(items)
            Return Me
        End Function

        Public Function Add(text As String) As DRAVOLIOListBox
            Me.AddItem(text)
            Return Me
        End Function

        Public Function AddRange(items As IEnumerable(Of String)) As DRAVOLIOListBox
            Me.AddItems(items)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOListBox
            Me.ClearItems()
            Return Me
        End Function

        Public Function SelectIndex(index As Integer) As DRAVOLIOListBox
            Me.SelectedIndex = index
            Return Me
        End Function

        Public Function SelectFirstItem() As DRAVOLIOListBox
            Me.SelectFirst()
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOListBox
            Me.SelectNone()
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOListBox
            If handler IsNot Nothing Then
                AddHandler Me.SelectionChanged, handler
            End If
            Return Me
        End Function

        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOListBox, Integer, String)) As DRAVOLIOListBox
            Dim owner As DRAVOLIOListBox = Me
            If action Is Nothing Then
                Return Me
            End If
            ' The lambda reads SelectedIndex and SelectedItem when the event fires, so the action
            ' sees the state after the change. A cleared selection gives -1 and an empty string.
            AddHandler Me.SelectionChanged, Sub(sender As Object, e As EventArgs) action.Invoke(owner, owner.SelectedIndex, owner.SelectedItem)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOListBox
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            ' Rebinding the same instance does nothing. Unbinding while a scroll adapter exists
            ' cancels its interaction first, because repeat ticks are posted through these
            ' services.
            If Not Object.ReferenceEquals(Me._runtimeServices, services) Then
                If services Is Nothing AndAlso Me._scroll IsNot Nothing Then
                    Me._scroll.CancelInteraction()
                End If
                Me._runtimeServices = services
            End If
        End Sub

        ''' <summary>
        ''' Serves as the scroll adapter's repeat-clock poster. Returns False, meaning the action
        ''' was not posted, when there is no action or no services are bound.
        ''' </summary>
        Private Function PostListBoxScrollRepeatToUiThread(action As Action) As Boolean
            If action Is Nothing Then
                Return False
            End If
            If Me._runtimeServices Is Nothing Then
                Return False
            End If
            Return Me._runtimeServices.PostToUiThread(action, "DRAVOLIOListBox.ScrollRepeatClock")
        End Function

        ''' <summary>
        ''' Creates the scroll adapter and painters on first use; on later renders it only pushes
        ''' the new theme context into the existing adapter. A null context leaves everything
        ''' untouched.
        ''' </summary>
        Private Sub EnsureRenderResources(ctx As DRAVOLIOThemeContext)
            If ctx Is Nothing Then
                Return
            End If
            If Me._scroll Is Nothing Then
                Me._scroll = ScrollFactory.Create(ctx, AddressOf Me.InvalidateVisual, 10.0F, 36.0F, AddressOf Me.PostListBoxScrollRepeatToUiThread)
            Else
                Me._scroll.UpdateThemeContext(ctx)
            End If
            If Me._frameSurface Is Nothing Then
                Me._frameSurface = New DRAVOLIOSurfaceFramePainter()
            End If
            If Me._rowPainter Is Nothing Then
                Me._rowPainter = New ListPopup.ListRowPainter()
            End If
        End Sub

        ''' <summary>
        ''' Maps any index outside 0..Count-1 to -1, the shared "none" value.
        ''' </summary>
        Private Function NormalizeIndex(value As Integer) As Integer
            If value < 0 OrElse value >= Me._items.Count Then
                Return -1
            End If
            Return value
        End Function

        Private Function GetItemText(index As Integer) As String
            If index < 0 OrElse index >= Me._items.Count Then
                Return String.Empty
            End If
            Return If(Me._items(index), String.Empty)
        End Function

        Private Sub EnsureSelectionVisible()
            ' Returns early before the first render, when there is no adapter yet, and when
            ' nothing is selected.
            If Me._scroll Is Nothing Then
                Return
            End If
            If Me._selectedIndex < 0 OrElse Me._selectedIndex >= Me._items.Count Then
                Return
            End If
            ' Reconfigures with the current count so the target offset covers items added since
            ' the last render. Without a cached host rect, the viewport is taken to be one row
            ' high.
            Me.EnsureLinearVirtualizationConfigured(Me._items.Count, Math.Max(1.0F, Me._lastRowH))
            Dim hostHeight As Single = If(Me._lastHost.IsEmpty, Math.Max(1.0F, Me._lastRowH), Math.Max(1.0F, Me._lastHost.Height))
            ' The coordinator computes the target from the current offset and viewport height with
            ' Nearest alignment, and the adapter then scrolls to that offset.
            Dim request As DRAVOLIOVirtualizationScrollRequest = Me._virtualization.CreateScrollToIndexRequest(
                Me._selectedIndex,
                Me._scroll.Offset,
                hostHeight,
                DRAVOLIOVirtualizationAlignment.Nearest)
            Me._scroll.ScrollToOffset(request.TargetOffsetPx)
        End Sub

        ''' <summary>
        ''' Configure must run before the environment stamp is evaluated. The stamp combines the
        ''' theme context, the item revision, a size revision and the viewport height, so a change
        ''' in any of these reaches the coordinator. Returns the total scrollable extent, which
        ''' Render passes to the scroll adapter.
        ''' </summary>
        Private Function PrepareLinearVirtualization(ctx As DRAVOLIOThemeContext, viewportRect As SKRect, itemCount As Integer, rowHeightPx As Single) As Single
            Me.EnsureLinearVirtualizationConfigured(itemCount, rowHeightPx)
            Dim stamp As DRAVOLIOVirtualizationEnvironmentStamp = DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                ctx,
                Me._itemCollectionRevision,
                DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(viewportRect.Width, viewportRect.Height),
                viewportRect.Height)
            Me._virtualization.EvaluateEnvironment(stamp)
            Return Me._virtualization.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' Uses the current scroll offset (0 before an adapter exists) and a non-negative viewport
        ''' height to get the plan of rows to realize.
        ''' </summary>
        Private Function UpdateLinearVirtualizationViewport(viewportRect As SKRect) As DRAVOLIOVirtualizationRealizationPlan
            Return Me._virtualization.UpdateViewport(
                If(Me._scroll Is Nothing, 0.0F, Me._scroll.Offset),
                Math.Max(0.0F, viewportRect.Height))
        End Function

        ''' <summary>
        ''' Called by both EnsureSelectionVisible and PrepareLinearVirtualization so they share one
        ''' configuration. The count is clamped to at least 0 and the row height to at least 1
        ''' pixel.
        ''' </summary>
        Private Sub EnsureLinearVirtualizationConfigured(itemCount As Integer, rowHeightPx As Single)
            Me._virtualization.Configure(
                Math.Max(0, itemCount),
                Math.Max(1.0F, rowHeightPx),
                2,
                DRAVOLIOVirtualizationAxis.Vertical,
                DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
        End Sub

        ''' <summary>
        ''' Needs the content rect cached by Render, so it returns -1 before the first render and
        ''' after a state reset. The coordinator maps the point's Y, within the content top and
        ''' bottom and shifted by the scroll offset, to an item index.
        ''' </summary>
        Private Function ResolveVirtualizedHitIndex(ptPx As SKPoint) As Integer
            If Me._lastContent.IsEmpty Then
                Return -1
            End If
            Return Me._virtualization.ResolveIndexAtPointY(
                ptPx.Y,
                Me._lastContent.Top,
                Me._lastContent.Bottom,
                If(Me._scroll Is Nothing, 0.0F, Me._scroll.Offset))
        End Function

        Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
            ' Any previous run is disposed first.
            Me.StopSelectionMotion()
            ' Selecting from nothing, clearing, or re-selecting the same row snaps immediately
            ' with no animation.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                Me._hasSelectionMotion = False
                Me._selectionMotionProgress = 1.0F
                Return
            End If

            Me._selectionMotionFromIndex = previousIndex
            Me._selectionMotionToIndex = nextIndex
            Me._selectionMotionProgress = 0.0F
            Me._hasSelectionMotion = True
            Dim motionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            ' When the motion plan says not to animate, the completion handler runs at once,
            ' leaving progress at 1.
            If Not motionPlan.ShouldAnimate Then
                Me.CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            Me._selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOListBox.RowSelection",
                motionPlan,
                AddressOf Me.InvalidateVisual,
                AddressOf Me.ApplySelectionMotionFrame,
                AddressOf Me.CompleteSelectionMotionFrame,
                Nothing)
            Me._selectionMotionRunner.Start()
        End Sub

        ''' <summary>
        ''' Each frame stores the clamped progress and redraws; DrawSelectionMotionRow reads that
        ''' progress to interpolate the row position.
        ''' </summary>
        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If
            Me._selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clearing these fields makes IsSelectionMotionActive false, so the regular row renderer
        ''' draws the selected row again.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            Me._selectionMotionProgress = 1.0F
            Me._hasSelectionMotion = False
            Me._selectionMotionRunner = Nothing
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Also called wherever indices shift, so a slide never points at stale rows.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If Me._selectionMotionRunner IsNot Nothing Then
                Me._selectionMotionRunner.Dispose()
                Me._selectionMotionRunner = Nothing
            End If

            Me._hasSelectionMotion = False
            Me._selectionMotionProgress = 1.0F
        End Sub

        ''' <summary>
        ''' All three conditions must hold. While this is true, Render passes -1 as the selection to
        ''' the row renderer, so only DrawSelectionMotionRow draws the selected row.
        ''' </summary>
        Private Function IsSelectionMotionActive() As Boolean
            Return Me._hasSelectionMotion AndAlso Me._selectionMotionRunner IsNot Nothing AndAlso Me._selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' Uses the uniform cached row height, not the virtualization plan. Index 3 with 40 px
        ''' rows, content top 10 and offset 50 gives 10 + 120 - 50 = 80. Returns NaN for an invalid
        ''' index, a content area of 1 px or less, or a row lying entirely outside the content
        ''' beyond a 1 px tolerance.
        ''' </summary>
        Private Function ResolveVisibleRowTop(index As Integer, contentRect As SKRect) As Single
            If index < 0 OrElse index >= Me._items.Count Then
                Return Single.NaN
            End If
            If contentRect.Height <= 1.0F Then
                Return Single.NaN
            End If
            Dim scrollOffset As Single = If(Me._scroll Is Nothing, 0.0F, Me._scroll.Offset)
            Dim rowTop As Single = contentRect.Top + (index * Math.Max(1.0F, Me._lastRowH)) - scrollOffset
            If rowTop + Math.Max(1.0F, Me._lastRowH) < contentRect.Top - 1.0F OrElse rowTop > contentRect.Bottom + 1.0F Then
                Return Single.NaN
            End If
            Return rowTop
        End Function

        Private Sub MarkItemCollectionChanged()
            ' Wraps to 0 instead of overflowing, so the new value still differs from the previous
            ' one.
            If Me._itemCollectionRevision = Integer.MaxValue Then
                Me._itemCollectionRevision = 0
                Return
            End If

            Me._itemCollectionRevision += 1
        End Sub

        ''' <summary>
        ''' Clears hover, press, scrollbar hover, animation and cached geometry, and gives the
        ''' adapter an empty viewport with zero extent. Render calls it whenever it stops before
        ''' drawing rows. The selection itself is kept.
        ''' </summary>
        Private Sub ResetTransientState(dpi As Single)
            dpi = PixelSnap.SafeDpi(dpi)
            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._isOverScrollbar = False
            Me.StopSelectionMotion()
            Me._lastHost = SKRect.Empty
            Me._lastContent = SKRect.Empty
            Me._lastVirtualizationPlan = Nothing
            If Me._scroll IsNot Nothing Then
                Me._scroll.Update(SKRect.Empty, dpi, 0.0F)
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ListBox, "DRAVOLIOListBox.OnMouseMove")
            If Me._scroll Is Nothing Then
                Return
            End If
            Dim redraw As Boolean = False
            ' A pointer at or right of the content rect's right edge is on the scrollbar rail. The
            ' adapter gets the move there and any row hover is cleared.
            If Not Me._lastContent.IsEmpty AndAlso ptPx.X >= Me._lastContent.Right Then
                Me._scroll.MouseMove(ptPx)
                If Not Me._isOverScrollbar Then
                    Me._isOverScrollbar = True
                    redraw = True
                End If

                If Me._hoverIndex <> -1 Then
                    Me._hoverIndex = -1
                    redraw = True
                End If

                If redraw Then
                    Me.InvalidateVisual()
                End If
                Return
            End If

            ' Elsewhere the adapter still gets the move first, and its result decides whether the
            ' pointer counts as over the scrollbar. Only otherwise is the hovered row resolved,
            ' and a redraw is requested only when some state changed.
            Dim overScrollbar As Boolean = Me._scroll.MouseMove(ptPx)
            If Me._isOverScrollbar <> overScrollbar Then
                Me._isOverScrollbar = overScrollbar
                redraw = True
            End If

            If overScrollbar Then
                If Me._hoverIndex <> -1 Then
                    Me._hoverIndex = -1
                    redraw = True
                End If

                If redraw Then
                    Me.InvalidateVisual()
                End If
                Return
            End If

            Dim index As Integer = Me.ResolveVirtualizedHitIndex(ptPx)
            If index <> Me._hoverIndex Then
                Me._hoverIndex = index
                redraw = True
            End If

            If redraw Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ListBox, "DRAVOLIOListBox.OnMouseDown")
            ' Handled only when a scroll adapter exists, the control is enabled and the button
            ' code is 1048576; focus is requested before hit-testing.
            If Me._scroll Is Nothing Then
                Return False
            End If
            If Not Me.Enabled Then
                Return False
            End If
            If button <> 1048576 Then
                Return False
            End If
            Me.RequestFocus()
            Dim rowHeight As Single = Math.Max(1.0F, Me._lastRowH)
            Dim factor As Single = 0.9F
            ' A press on the rail goes to the adapter with the current row height and a 0.9
            ' factor. If the adapter takes the press, no row becomes pressed.
            If Not Me._lastContent.IsEmpty AndAlso ptPx.X >= Me._lastContent.Right AndAlso Me._scroll.MouseDown(ptPx, rowHeight, factor) Then
                Me._pressedIndex = -1
                Me.InvalidateVisual()
                Return True
            End If

            ' Presses in the content also go to the adapter first, which may claim them; otherwise
            ' the row under the pointer becomes pressed.
            If Me._scroll.MouseDown(ptPx, rowHeight, factor) Then
                Me._pressedIndex = -1
                Me.InvalidateVisual()
                Return True
            End If

            Me._pressedIndex = Me.ResolveVirtualizedHitIndex(ptPx)
            Me.InvalidateVisual()
            ' Reports the press as handled only when it hit a row.
            Return Me._pressedIndex >= 0
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If Me._scroll Is Nothing Then
                Return False
            End If
            If button <> 1048576 Then
                Return False
            End If
            ' The adapter's MouseUp runs on every release of this button, before any row logic, so
            ' a drag ends even when released over a row.
            Dim scrollUp As Boolean = Me._scroll.MouseUp()
            If Not Me._lastContent.IsEmpty AndAlso ptPx.X >= Me._lastContent.Right Then
                Me._pressedIndex = -1
                Me.InvalidateVisual()
                Return scrollUp
            End If

            Dim index As Integer = Me.ResolveVirtualizedHitIndex(ptPx)
            Dim pressedIndex As Integer = Me._pressedIndex
            Me._pressedIndex = -1
            ' A click selects only when press and release land on the same row. Releasing on
            ' another row or outside every row just clears the pressed state.
            If pressedIndex >= 0 AndAlso index = pressedIndex Then
                Me.SelectedIndex = index
                Me.InvalidateVisual()
                Return True
            End If

            Me.InvalidateVisual()
            Return scrollUp
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If Me._scroll IsNot Nothing Then
                Me._scroll.MouseLeave()
            End If
            If Me._hoverIndex <> -1 OrElse Me._pressedIndex <> -1 OrElse Me._isOverScrollbar Then
                Me._hoverIndex = -1
                Me._pressedIndex = -1
                Me._isOverScrollbar = False
                Me.InvalidateVisual()
            End If
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then
                Return False
            End If
            ' Wheel input is claimed only after a render has created the scroll adapter and while
            ' there are items.
            Return Me._scroll IsNot Nothing AndAlso Me._items.Count > 0
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not Me.WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If
            If Me._scroll Is Nothing Then
                Return False
            End If
            If Me._items.Count <= 0 Then
                Return False
            End If
            Dim rowHeight As Single = Math.Max(1.0F, Me._lastRowH)
            ' Adds the adapter's own check of whether this delta can scroll at the current row
            ' height.
            Return Me._scroll.CanMouseWheel(delta, rowHeight)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ListBox, "DRAVOLIOListBox.OnMouseWheel")
            If Me._scroll Is Nothing Then
                Return
            End If
            If Me._items.Count <= 0 Then
                Return
            End If
            ' Wheel scrolling takes focus and redraws only when the adapter's MouseWheel returns
            ' True.
            Me.RequestFocus()
            Dim rowHeight As Single = Math.Max(1.0F, Me._lastRowH)
            If Me._scroll.MouseWheel(delta, rowHeight) Then
                Me.InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Me.Enabled Then
                Return False
            End If
            If Me._items.Count <= 0 Then
                Return False
            End If
            ' Up and Down step, Home and End jump to the ends, and Escape clears. Each returns
            ' False when the selection would not change, reporting the key as unhandled; Left and
            ' Right are never handled.
            Select Case keyCode
                Case Keys.Up
                    Return Me.MoveSelectionByKeyboard(-1)
                Case Keys.Down
                    Return Me.MoveSelectionByKeyboard(1)
                Case Keys.Home
                    If Me._selectedIndex = 0 Then
                        Return False
                    End If
                    Me.SelectedIndex = 0
                    Return True
                Case Keys.End
                    Dim lastIndex As Integer = Me._items.Count - 1
                    If Me._selectedIndex = lastIndex Then
                        Return False
                    End If
                    Me.SelectedIndex = lastIndex
                    Return True
                Case Keys.Escape
                    If Me._selectedIndex = -1 Then
                        Return False
                    End If
                    Me.SelectedIndex = -1
                    Return True
                Case Keys.Left
                    Return False
                Case Keys.Right
                    Return False
                Case Else
                    Return False
            End Select
        End Function

        Private Function MoveSelectionByKeyboard(direction As Integer) As Boolean
            If direction = 0 OrElse Me._items.Count <= 0 Then
                Return False
            End If
            ' With no selection, Down starts at the first item and Up at the last.
            Dim candidate As Integer = Me._selectedIndex
            If candidate < 0 Then
                candidate = If(direction > 0, 0, Me._items.Count - 1)
            Else
                candidate += direction
            End If
            ' Otherwise the step is clamped to the ends. Down on the last of 5 items gives 5,
            ' clamped to 4, which equals the current index, so False is returned.
            If candidate < 0 Then
                candidate = 0
            End If
            If candidate >= Me._items.Count Then
                candidate = Me._items.Count - 1
            End If
            If candidate = Me._selectedIndex Then
                Return False
            End If
            Me.SelectedIndex = candidate
            Return True
        End Function

        Protected Overrides Sub OnDetached()
            ' Detaching cancels the animation and any pointer or scroll interaction but keeps the
            ' items and selection.
            MyBase.OnDetached()
            Me.StopSelectionMotion()
            Me.CancelVirtualizationLifecycleInteractions()
        End Sub

        Private Sub CancelVirtualizationLifecycleInteractions()
            Me._pressedIndex = -1
            Me._hoverIndex = -1
            Me._isOverScrollbar = False
            Me._lastVirtualizationPlan = Nothing
            ' An exception from the adapter's cancel goes to the silencer so detaching or
            ' disposing continues.
            Try
                If Me._scroll IsNot Nothing Then
                    Me._scroll.CancelInteraction()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(CancelVirtualizationLifecycleInteractions))
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Animation and interactions are stopped on both dispose paths. Owned helpers are
            ' disposed only when disposing, each in its own Try so one failure does not skip the
            ' rest, and the base runs last.
            Me.StopSelectionMotion()

            Me.CancelVirtualizationLifecycleInteractions()
            If disposing Then
                Try
                    Me._scroll?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try

                Try
                    Me._rowPainter?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try

                Try
                    Me._frameSurface?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try

                Try
                    Me._shadowPainter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Both layout sizes run the full intrinsic measure and take one part of its result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Row height is converted from the plan's pixels back to device-independent units by
        ''' dividing by its DPI, with a missing or non-positive DPI counted as 1. Without a plan,
        ''' the medium row token is used. The desired size combines the scroll content size, the
        ''' widest item text and a visible-row count derived from the item count; the maximum is
        ''' unbounded.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim layoutPlan As DRAVOLIOListBoxLayoutPlan = DRAVOLIOListBoxLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    resolvedContext.IntegrationContext,
                    resolvedContext.AvailableSize,
                    intent,
                    DRAVOLIOListBoxLayoutPlan.Thresholds))
            Dim dpi As Single = If(layoutPlan Is Nothing OrElse layoutPlan.Dpi <= 0.0F, 1.0F, layoutPlan.Dpi)
            Dim rowHeight As Single = If(layoutPlan Is Nothing, CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium), layoutPlan.RowHeightPx / dpi)
            Dim visibleRows As Integer = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListBoxVisibleRows(Me._items.Count)
            Dim scrollContent As SKSize = Me.GetDesiredScrollContentSize(resolvedContext, resolvedContext.AvailableSize)
            Dim longestText As Single = Me.ResolveLongestItemTextWidth(resolvedContext)
            Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListBoxDesiredSize(
                scrollContent,
                longestText,
                visibleRows,
                rowHeight)
            Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListBoxMinimumSize(rowHeight)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(6.0F),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim layoutPlan As DRAVOLIOListBoxLayoutPlan = DRAVOLIOListBoxLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    resolvedContext.IntegrationContext,
                    viewportSize,
                    Me.SizeIntent,
                    DRAVOLIOListBoxLayoutPlan.Thresholds))
            Dim dpi As Single = If(layoutPlan Is Nothing OrElse layoutPlan.Dpi <= 0.0F, 1.0F, layoutPlan.Dpi)
            Dim rowHeight As Single = If(layoutPlan Is Nothing, CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium), layoutPlan.RowHeightPx / dpi)
            Dim padding As Single = If(layoutPlan Is Nothing, 8.0F, layoutPlan.SurfacePaddingPx / dpi)
            ' Height grows linearly with the item count: 10 rows of 32 with padding 8 gives 320 +
            ' 16 = 336.
            Dim height As Single = (rowHeight * Math.Max(0, Me._items.Count)) + (padding * 2.0F)
            ' Width is the widest item text plus padding on both sides plus a fixed 28.
            Dim width As Single = Math.Max(0.0F, Me.ResolveLongestItemTextWidth(resolvedContext) + (padding * 2.0F) + 28.0F)
            Return New SKSize(width, height)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A null measure context falls back to unbounded space, default density and scale 1.
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Measures every item in body style with no wrap limit, so the cost grows with the item
        ''' count on each measure pass.
        ''' </summary>
        Private Function ResolveLongestItemTextWidth(context As DRAVOLIOSizeContext) As Single
            Dim width As Single = 0.0F
            For Each item As String In Me._items
                Dim measured As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    If(item, String.Empty),
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    Single.PositiveInfinity,
                    False)
                width = Math.Max(width, measured.Size.Width)
            Next

            Return width
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Returns silently for a null canvas or context, bounds of 1 px or less, or a missing
            ' theme or frame theme.
            If canvas Is Nothing Then
                Return
            End If
            If ctx Is Nothing Then
                Return
            End If
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If
            Me.EnsureRenderResources(ctx)
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing Then
                Return
            End If
            Dim frameTheme As IMASFrameSurfaceTheme = DRAVOLIOAppThemeContracts.Families(theme).FrameSurface
            If frameTheme Is Nothing Then
                Return
            End If
            Dim baseRingMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim rect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, baseRingMetrics)
            ' The plan is cached for padding and row height. A collapsed plan resets transient
            ' state and draws nothing.
            Me._lastLayoutPlan = DRAVOLIOListBoxLayoutPlan.Create(ctx, rect, Me.SizeIntent)
            If Me._lastLayoutPlan IsNot Nothing AndAlso Me._lastLayoutPlan.IsCollapsed Then
                Me.ResetTransientState(dpi)
                Return
            End If
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return
            End If
            Dim shellRadius As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, rect, dpi)
            shellRadius = PixelSnap.SafeRadius(shellRadius)
            ' The layered shadow is drawn only while the control is enabled.
            If Me.Enabled Then
                Dim layeredShadow As DRAVOLIOLayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(_contract)
                Me._shadowPainter.DrawLayeredShadow(canvas, rect, _contract, dpi, frameTheme.ShadowBase, layeredShadow)
            End If

            If Me._frameSurface IsNot Nothing Then
                ' First tries the switchable viewport card surface, then falls back to a level-5
                ' frame. Without a frame painter, a plain rounded fill is drawn.
                If Not Me._frameSurface.TryDrawSwitchableViewportCardSurface(canvas, ctx, rect, shellRadius, dpi, 1.0F) Then
                    Me._frameSurface.Draw(canvas, rect, shellRadius, dpi, frameTheme, DRAVOLIOSurfaceFrameStrength.Level5, DRAVOLIOSurfaceFrameStrength.Level5)
                End If
            Else
                Using surfacePaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = frameTheme.FallbackFill
                }
                    canvas.DrawRoundRect(rect, shellRadius, shellRadius, surfacePaint)
                End Using
            End If

            ' An empty list still shows the shell but clears hover, press and cached geometry, so
            ' input resolves no row.
            If Me._items.Count <= 0 Then
                Me.ResetTransientState(dpi)
                Return
            End If

            Dim padding As Single = If(Me._lastLayoutPlan IsNot Nothing, Me._lastLayoutPlan.SurfacePaddingPx, CollectionTokens.SurfacePaddingPx(dpi))
            Dim rowHeight As Single = If(Me._lastLayoutPlan IsNot Nothing, Me._lastLayoutPlan.RowHeightPx, CollectionTokens.RowHeightPx(DRAVOLIOListTreeIconSizeMode.Medium, dpi))
            ' Stored for the input handlers, which run between renders.
            Me._lastRowH = Math.Max(1.0F, rowHeight)
            Dim content As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(rect, padding))
            ' Content of 8 px or less in either direction is too small to lay out rows.
            If content.Width <= 8.0F OrElse content.Height <= 8.0F Then
                Me.ResetTransientState(dpi)
                Return
            End If

            ' The content rect leaves out the scrollbar rail built from the host. The host rect is
            ' kept separately for viewport height, and input handlers treat X at or beyond
            ' contentRect.Right as the rail.
            Dim contentRect As SKRect = ScrollRailPolicy.Build(content, dpi).ContentRect
            Me._lastHost = content
            Me._lastContent = contentRect
            ' Order matters: virtualization is configured and evaluated before the adapter
            ' receives the extent, and the adapter is updated before the viewport plan reads its
            ' offset.
            Dim virtualExtent As Single = Me.PrepareLinearVirtualization(ctx, content, Me._items.Count, Me._lastRowH)
            Me._scroll.Update(content, dpi, virtualExtent)
            Me._lastVirtualizationPlan = Me.UpdateLinearVirtualizationViewport(content)

            ' Rows and scrollbar are clipped to a rounded rect inset from the ring base rect by at
            ' least 1 px, with the radius reduced to match. The clip is skipped when that rect is
            ' 2 px or less.
            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim ringRectLocal As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(rect, ringMetrics)
            Dim ringRadius As Single = PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, ringRectLocal, dpi))
            Dim clipInset As Single = Math.Max(1.0F, ringMetrics.RingPathInsetPx)
            Dim clipRect As SKRect = ringRectLocal
            clipRect.Inflate(-clipInset, -clipInset)
            clipRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(clipRect, ringMetrics)
            Dim clipRadius As Single = CornerRadii.ResolveInsetRadiusPx(ringRadius, clipInset)
            Dim saved As Integer = canvas.Save()
            If clipRect.Width > 2.0F AndAlso clipRect.Height > 2.0F Then
                Using clipPath As New SKPath()
                    clipPath.AddRoundRect(clipRect, clipRadius, clipRadius, SKPathDirection.Clockwise)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)
                End Using
            End If

            ' Rows get the content rect, the cached row height and the realization plan. The
            ' selected index is hidden while a slide is active.
            ListPopup.ListRenderEngine.RenderRows(
                _rowContract,
                canvas,
                ctx,
                Me._items.Count,
                AddressOf Me.GetItemText,
                contentRect,
                Me._rowPainter,
                Me._scroll,
                dpi,
                Me._lastRowH,
                Me._hoverIndex,
                If(Me.IsSelectionMotionActive(), -1, Me._selectedIndex),
                Me._pressedIndex,
                Me._lastVirtualizationPlan)
            ' Drawn after the rows and before the scrollbar, so the sliding highlight sits over
            ' the rows but under the bar.
            Me.DrawSelectionMotionRow(canvas, ctx, contentRect, dpi)
            Me._scroll.Draw(canvas, Me._isOverScrollbar)
            ' Restoring to the saved count removes the clip before the caller draws anything else.
            canvas.RestoreToCount(saved)
        End Sub

        ''' <summary>
        ''' Interpolates the highlight between the old and new row tops by progress: from 80 to 200
        ''' at 0.25 gives 110. If only one end is visible, the highlight stays at that end; if
        ''' neither is, nothing is drawn. Text and row index come from the target row.
        ''' </summary>
        Private Sub DrawSelectionMotionRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, contentRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If
            If Not Me.IsSelectionMotionActive() Then
                Return
            End If
            If Me._rowPainter Is Nothing Then
                Return
            End If
            If Me._scroll Is Nothing Then
                Return
            End If
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then
                Return
            End If
            Dim fromTop As Single = Me.ResolveVisibleRowTop(Me._selectionMotionFromIndex, contentRect)
            Dim toTop As Single = Me.ResolveVisibleRowTop(Me._selectionMotionToIndex, contentRect)
            If Single.IsNaN(fromTop) AndAlso Single.IsNaN(toTop) Then
                Return
            End If
            If Single.IsNaN(fromTop) Then
                fromTop = toTop
            End If
            If Single.IsNaN(toTop) Then
                toTop = fromTop
            End If
            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(Me._selectionMotionProgress)
            Dim rowTop As Single = fromTop + ((toTop - fromTop) * progress)
            Dim row As ListPopup.ListRowLayout.RowMetrics = ListPopup.ListRowLayout.BuildRowMetrics(
                _rowContract,
                contentRect,
                rowTop,
                Math.Max(1.0F, Me._lastRowH),
                dpi,
                Math.Max(0, Me._selectionMotionToIndex),
                Me._items.Count)
            Me._rowPainter.DrawRow(canvas, ctx, row, dpi, Me.GetItemText(Me._selectionMotionToIndex), DRAVOLIOInteractionState.Selected, _rowContract)
        End Sub

    End Class

End Namespace
