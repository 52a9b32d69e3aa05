' A partial list view control that owns its items and columns and exposes them through read-only
' views, alongside hover, press, selection, sort, inline rename and icon-resolution state.
' Property setters normalize their input, return early when nothing changes, and then mark layout
' or item revisions and request a repaint. Adding, clearing or replacing items keeps a
' group-header count in step with the collection, and clearing or replacing items raises
' SelectedIndexChanged only after the state is reset and a repaint has been requested. Measurement
' builds a layout plan from the view mode and the DIP sizes and resolves a preferred viewport
' height from the item count. Content size then comes from the visible column widths in Details
' mode, or otherwise from the widest measured item text.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Input
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Values
Imports Privarex.UI.Theming
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Components.ListRendering
Imports Privarex.UI.Virtualization
Imports Privarex.UI.Architecture
Namespace Components
    Partial Public NotInheritable Class DRAVOLIOListView
        Inherits DRAVOLIOControlBase
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract
        Implements Privarex.UI.Layout.IMASScrollContentSizeContract
        Implements Privarex.UI.Composition.IMASLayoutParticipant
        Implements Privarex.UI.Controls.IMASControlRuntimeServicesConsumer


        ''' <summary>
        ''' Both contracts are resolved once, when the type is first used, and are shared by every
        ''' instance; an exception thrown during resolution surfaces as a type initialization
        ''' failure rather than at a particular call site.
        ''' </summary>
        Private Shared ReadOnly _rowContract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListRowContract))
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListView))
        ''' <summary>
        ''' The mutable lists are private and are changed only through the Add/Clear/SetItemsFrom
        ''' members below, so the group-header count and revision marks can be kept in step with
        ''' them.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOListViewItem)()
        Private ReadOnly _columns As New List(Of DRAVOLIOListViewColumn)()
        ''' <summary>
        ''' These read-only wrappers are created once in the constructor; they reflect later changes
        ''' to the underlying lists, but callers cannot add or remove through them.
        ''' </summary>
        Private ReadOnly _itemsView As IReadOnlyList(Of DRAVOLIOListViewItem)
        Private ReadOnly _columnsView As IReadOnlyList(Of DRAVOLIOListViewColumn)
        Private ReadOnly _surface As New DRAVOLIOSurfaceFramePainter()
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        Private _rowPainter As ListRowPainter = Nothing
        Private _scroll As SkiaScrollAdapter = Nothing
        Private _lastTypography As DRAVOLIOTypography = Nothing
        ''' <summary>
        ''' Row indices use -1 to mean "no row"; ClearItems resets both fields to -1 so they can
        ''' never point past an emptied list.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _pendingContextMenuIndex As Integer = -1
        Private _pendingContextMenuIsEmptySpace As Boolean
        Private _pendingContextMenuPointPx As SKPoint = New SKPoint(0.0F, 0.0F)
        Private _pendingContextMenuAnchorRectPx As SKRect = SKRect.Empty
        Private ReadOnly _scrollInteraction As New DRAVOLIOScrollInteractionController()
        Private ReadOnly _itemDoubleClick As New DRAVOLIODoubleClickTracker(Of Integer)()
        Private ReadOnly _headerResizeDoubleClick As New DRAVOLIODoubleClickTracker(Of Integer)()
        Private _lastHostRectPx As SKRect = SKRect.Empty
        Private _lastContentRectPx As SKRect = SKRect.Empty
        Private _lastRailRectPx As SKRect = SKRect.Empty
        Private _lastHeaderRectPx As SKRect = SKRect.Empty
        Private _lastRowsViewportPx As SKRect = SKRect.Empty
        Private _viewMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.List
        Private _headerHeightDip As Single = 32.0F
        Private ReadOnly _columnResize As New DRAVOLIOListViewColumnResizeController()
        ''' <summary>
        ''' Header cell rectangles cached from the last layout pass; ClearColumns empties this list
        ''' so stale rectangles are not hit-tested against columns that no longer exist.
        ''' </summary>
        Private _lastHeaderColumnRectsPx As New List(Of SKRect)()
        ''' <summary>
        ''' A column of -1 means no sort column; SetSortState forces -1 whenever the direction is
        ''' None.
        ''' </summary>
        Private _sortColumnIndex As Integer = -1
        Private _sortDirection As DRAVOLIOListViewSortDirection = DRAVOLIOListViewSortDirection.None
        ''' <summary>
        ''' When this is True, DisposeOwnedIconResolver runs against the current resolver before
        ''' SetIconResolver installs a replacement.
        ''' </summary>
        Private _ownsIconResolver As Boolean = False
        Private _iconResolver As IMASIconResolver = Nothing
        Private _iconInvalidationSource As IMASIconInvalidationSource = Nothing
        Private _runtimeServices As DRAVOLIOControlRuntimeServices = Nothing
        Private _pendingIconInvalidation As Boolean
        Private _chromeMode As DRAVOLIOListViewChromeMode = DRAVOLIOListViewChromeMode.Standalone
        Private ReadOnly _selection As New DRAVOLIOListViewSelectionState()
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner = Nothing
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        ''' <summary>
        ''' A progress of 1.0 with _hasSelectionMotion False is the resting state with no animation
        ''' running.
        ''' </summary>
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean
        ''' <summary>
        ''' Starts dirty so the first read rebuilds the cached snapshots; MarkSelectionSnapshotDirty
        ''' is called whenever the selection actually changes.
        ''' </summary>
        Private _selectionSnapshotDirty As Boolean = True
        ''' <summary>
        ''' Both snapshots start as empty read-only lists, so a reader never sees Nothing even
        ''' before any selection exists.
        ''' </summary>
        Private _selectedIndicesSnapshot As IReadOnlyList(Of Integer) = New List(Of Integer)().AsReadOnly()
        Private _selectedItemsSnapshot As IReadOnlyList(Of DRAVOLIOListViewItem) = New List(Of DRAVOLIOListViewItem)().AsReadOnly()
        Private ReadOnly _virtualization As New DRAVOLIOListViewVirtualizationCoordinator()
        ''' <summary>
        ''' Item and layout revisions are bumped through MarkItemCollectionChanged and
        ''' MarkListViewLayoutChanged rather than written directly.
        ''' </summary>
        Private _itemCollectionRevision As Integer = 0
        Private _layoutRevision As Integer = 0
        ''' <summary>
        ''' Group-header count is incremented by each AddItem, recomputed from scratch by
        ''' SetItemsFrom, and reset to zero by ClearItems.
        ''' </summary>
        Private _groupHeaderCount As Integer = 0
        Private _lastVirtualizationPlan As DRAVOLIOVirtualizationRealizationPlan = Nothing
        Private _lastLayoutPlan As DRAVOLIOListViewLayoutPlan = Nothing
        Private _iconSizeMode As DRAVOLIOListTreeIconSizeMode = DRAVOLIOListTreeIconSizeMode.Large
        ''' <summary>
        ''' Row height and icon size start from the Large tokens so that they agree with the default
        ''' _iconSizeMode above.
        ''' </summary>
        Private _rowHeightDip As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Large)
        Private _itemIconSizeDip As Single = CollectionTokens.IconSizeDip(DRAVOLIOListTreeIconSizeMode.Large)




        Public Event ColumnHeaderClicked As EventHandler(Of DRAVOLIOListViewColumnClickEventArgs)

        Public Event SelectedIndexChanged As EventHandler

        Public Event ItemActivated As EventHandler

        Public Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOListViewItemContextMenuRequestedEventArgs)

        Public Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs)

        Private _inlineRenameActive As Boolean
        ''' <summary>
        ''' -1 means no row is being renamed; a selection start of -1 likewise means no text is
        ''' selected in the editor.
        ''' </summary>
        Private _inlineRenameIndex As Integer = -1
        Private _inlineRenameOriginalText As String = String.Empty
        Private _inlineRenameText As String = String.Empty
        Private _inlineRenameCaretIndex As Integer
        Private _inlineRenameSelectionStart As Integer = -1
        Private _inlineRenameSelectionLength As Integer
        Private _inlineRenameEditorRectPx As SKRect = SKRect.Empty
        Private _inlineRenameLastErrorText As String = String.Empty

        Public Event InlineRenameCommitted As EventHandler(Of DRAVOLIOListViewInlineRenameCommittedEventArgs)

        ''' <summary>
        ''' The read-only fields have to be assigned here, because AsReadOnly needs the list
        ''' instances that the field initializers have already created.
        ''' </summary>
        Public Sub New()
            _itemsView = _items.AsReadOnly()
            _columnsView = _columns.AsReadOnly()
        End Sub

        ''' <summary>
        ''' The order matters: the old resolver is disposed (if owned) before the field is
        ''' overwritten, ownership is then recorded for the new one, and only after that are its
        ''' events attached.
        ''' </summary>
        Public Sub SetIconResolver(ByVal resolver As IMASIconResolver, ByVal ownsResolver As Boolean)
            DisposeOwnedIconResolver()
            _iconResolver = resolver
            _ownsIconResolver = ownsResolver
            AttachIconResolverEvents()
            InvalidateVisual()
        End Sub

        Public Property ChromeMode As DRAVOLIOListViewChromeMode
            Get
                Return _chromeMode
            End Get
            Set(value As DRAVOLIOListViewChromeMode)
                ' A repaint is requested only on an actual change, so setting the same mode
                ' repeatedly costs nothing.
                If _chromeMode <> value Then
                    _chromeMode = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property SortColumnIndex As Integer
            Get
                Return _sortColumnIndex
            End Get
        End Property

        Public ReadOnly Property SortDirection As DRAVOLIOListViewSortDirection
            Get
                Return _sortDirection
            End Get
        End Property

        ''' <summary>
        ''' Normalization examples: (2, None) is stored as (-1, None), and (-5, Ascending) is stored
        ''' as (-1, Ascending); the column index is not compared with the column count here.
        ''' </summary>
        Public Sub SetSortState(ByVal columnIndex As Integer, ByVal direction As DRAVOLIOListViewSortDirection)
            If columnIndex < -1 Then columnIndex = -1
            If direction = DRAVOLIOListViewSortDirection.None Then columnIndex = -1
            ' When the normalized pair matches the current state, the method exits without
            ' repainting.
            If _sortColumnIndex = columnIndex AndAlso _sortDirection = direction Then Exit Sub
            _sortColumnIndex = columnIndex
            _sortDirection = direction
            InvalidateVisual()
        End Sub

        Public Sub ClearSortState()
            SetSortState(-1, DRAVOLIOListViewSortDirection.None)
        End Sub

        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOListViewItem)
            Get
                Return _itemsView
            End Get
        End Property

        Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIOListViewColumn)
            Get
                Return _columnsView
            End Get
        End Property

        Public Property ViewMode As DRAVOLIOListViewMode
            Get
                Return _viewMode
            End Get
            Set(value As DRAVOLIOListViewMode)
                ' Any active rename is cancelled before the mode switch, and afterwards the resize
                ' controller and cursor are reset so that no drag or resize cursor carries over
                ' into the other layout.
                If _viewMode = value Then Return
                CancelInlineRename(False)
                _viewMode = value
                MarkListViewLayoutChanged()
                _columnResize.Reset()
                ResetResizeCursor()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>Header height in DIP.</summary>
        Public Property HeaderHeightDip As Single
            Get
                Return _headerHeightDip
            End Get
            Set(value As Single)
                Dim v As Single = value
                ' Invalid or too-small values fall back to the 32 DIP default instead of being
                ' clamped: 12 becomes 32, NaN becomes 32, and 24 stays 24.
                If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 20.0F Then v = 32.0F
                ' The tolerance comparison keeps float round-off from triggering a repaint when
                ' the value is effectively unchanged.
                If Math.Abs(_headerHeightDip - v) < 0.0001F Then Return
                _headerHeightDip = v
                InvalidateVisual()
            End Set
        End Property

        Public Property IconSizeMode As DRAVOLIOListTreeIconSizeMode
            Get
                Return _iconSizeMode
            End Get
            Set(value As DRAVOLIOListTreeIconSizeMode)
                ' Changing the mode overwrites both RowHeightDip and ItemIconSizeDip with that
                ' mode's token values, which discards any custom values set earlier.
                Dim normalized As DRAVOLIOListTreeIconSizeMode = CollectionTokens.NormalizeMode(value)
                If _iconSizeMode = normalized Then Return
                _iconSizeMode = normalized
                _rowHeightDip = CollectionTokens.RowHeightDip(normalized)
                _itemIconSizeDip = CollectionTokens.IconSizeDip(normalized)
                MarkListViewLayoutChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property RowHeightDip As Single
            Get
                Return _rowHeightDip
            End Get
            Set(value As Single)
                ' The allowed range depends on the current icon size mode, so a height accepted in
                ' one mode may be clamped differently after the mode changes.
                Dim clamped As Single = CollectionTokens.ClampRowHeightDip(value, _iconSizeMode, 28.0F)
                If Math.Abs(_rowHeightDip - clamped) < 0.0001F Then Return
                _rowHeightDip = clamped
                MarkListViewLayoutChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property ItemIconSizeDip As Single
            Get
                Return _itemIconSizeDip
            End Get
            Set(value As Single)
                ' Like RowHeightDip, this clamps against the current mode, and a layout change is
                ' marked only when the clamped value actually differs.
                Dim clamped As Single = CollectionTokens.ClampIconSizeDip(value, _iconSizeMode)
                If Math.Abs(_itemIconSizeDip - clamped) < 0.0001F Then Return
                _itemIconSizeDip = clamped
                MarkListViewLayoutChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property IconResolver As IMASIconResolver
            Get
                Return _iconResolver
            End Get
            Set(value As IMASIconResolver)
                ' Assigning through this property never transfers ownership; use SetIconResolver
                ' with True to have the control dispose the resolver later.
                SetIconResolver(value, False)
            End Set
        End Property

        ''' <summary>
        ''' Columns are detached before the list is cleared, and the sort state is cleared too,
        ''' because any sort column index would otherwise refer to a column that was removed.
        ''' </summary>
        Public Sub ClearColumns()
            DetachAllColumns()
            _columns.Clear()
            _lastHeaderColumnRectsPx.Clear()
            _columnResize.Reset()
            ResetHeaderResizeClickMemory()
            ClearSortState()
            ResetResizeCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Adding a column only requests a repaint; unlike item changes, no layout revision is
        ''' marked.
        ''' </summary>
        Public Function AddColumn(text As String, widthDip As Single) As DRAVOLIOListViewColumn
            Dim col As New DRAVOLIOListViewColumn(text, widthDip)
            AttachColumnToThis(col)
            _columns.Add(col)
            InvalidateVisual()
            Return col
        End Function

        Public Sub AddColumn(column As DRAVOLIOListViewColumn)
            If column Is Nothing Then Return
            AttachColumnToThis(column)
            _columns.Add(column)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The rename is cancelled first because its row index points into the list that is about
        ''' to be emptied.
        ''' </summary>
        Public Sub ClearItems()
            CancelInlineRename(False)
            DetachAllItems()
            _items.Clear()
            _groupHeaderCount = 0
            MarkItemCollectionChanged()
            _hoverIndex = -1
            _pressedIndex = -1
            ResetItemClickMemory()
            StopSelectionMotion()
            ' Clear reports whether anything was actually selected, so SelectedIndexChanged fires
            ' only when the selection really changed.
            Dim removedSelection As Boolean = _selection.Clear()
            If removedSelection Then MarkSelectionSnapshotDirty()
            ' Scroll and column-resize interactions are cancelled so that an in-progress drag
            ' cannot continue against the emptied list.
            CancelScrollInteraction()
            _columnResize.CancelInteraction()
            ResetResizeCursor()
            InvalidateVisual()

            ' The event is raised last, after every field is consistent, so handlers that read the
            ' list see the cleared state.
            If removedSelection Then
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If
        End Sub


        Public Function AddItem(text As String) As DRAVOLIOListViewItem
            Dim it As New DRAVOLIOListViewItem(text)
            AttachItemToThis(it)
            _items.Add(it)
            ' IsGroupHeader is read once, at insertion time, to update the count.
            If it.IsGroupHeader Then
                _groupHeaderCount += 1
            End If
            MarkItemCollectionChanged()
            InvalidateVisual()
            Return it
        End Function


        Public Sub AddItem(item As DRAVOLIOListViewItem)
            If item Is Nothing Then Return
            AttachItemToThis(item)
            _items.Add(item)
            If item.IsGroupHeader Then
                _groupHeaderCount += 1
            End If
            MarkItemCollectionChanged()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' ClearItems runs first and can raise SelectedIndexChanged on its own; a Nothing argument
        ''' leaves the list empty.
        ''' </summary>
        Public Sub SetItemsFrom(items As IEnumerable(Of DRAVOLIOListViewItem))
            ClearItems()
            If items Is Nothing Then
                InvalidateVisual()
                Return
            End If

            Dim groupCount As Integer = 0
            For Each it As DRAVOLIOListViewItem In items
                ' Nothing entries in the sequence are skipped rather than stored.
                If it Is Nothing Then Continue For
                AttachItemToThis(it)
                _items.Add(it)
                If it.IsGroupHeader Then groupCount += 1
            Next
            ' The count is recomputed from the new sequence instead of being incremented, since
            ' ClearItems has just reset it to zero.
            _groupHeaderCount = groupCount
            MarkItemCollectionChanged()

            ' Selection is normalized against the new item count and the per-item enabled check;
            ' the call returns True when any selected index was removed or cleared.
            Dim removedOrCleared As Boolean = _selection.NormalizeAfterItemsChanged(_items.Count, AddressOf IsItemEnabled)
            If removedOrCleared Then MarkSelectionSnapshotDirty()
            InvalidateVisual()

            If removedOrCleared Then
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Returns -1 for Nothing or for an item not in the list; List.IndexOf matches items with
        ''' Equals.
        ''' </summary>
        Public Function IndexOfItem(ByVal item As DRAVOLIOListViewItem) As Integer
            If item Is Nothing Then Return -1
            Return _items.IndexOf(item)
        End Function

        ''' <summary>
        ''' Both layout-participant entry points run the full intrinsic measurement with the
        ''' control's own SizeIntent, so every call measures again.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Measurement takes two passes: a preview height from the raw DIP fields produces a
        ''' viewport, a layout plan is built for that viewport, and the height is then recomputed
        ''' from the plan's row and header sizes before content size is taken.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' With no plan, the preview uses _rowHeightDip and _headerHeightDip directly.
            Dim previewHeight As Single = ResolvePreferredViewportHeight(Nothing)
            Dim viewportSize As SKSize = ResolveIntrinsicViewportSize(sizeContext, previewHeight)
            Dim measuredLayoutPlan As DRAVOLIOListViewLayoutPlan = DRAVOLIOListViewLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(sizeContext.IntegrationContext, viewportSize, intent, DRAVOLIOListViewLayoutPlan.Thresholds),
                _viewMode,
                _rowHeightDip,
                _headerHeightDip,
                _itemIconSizeDip)
            Dim preferredHeight As Single = ResolvePreferredViewportHeight(measuredLayoutPlan)
            viewportSize = ResolveIntrinsicViewportSize(sizeContext, preferredHeight)
            Dim contentSize As SKSize = GetDesiredScrollContentSize(sizeContext, viewportSize)
            Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewDesiredSize(viewportSize, contentSize, preferredHeight)
            Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewMinimumSize()
            ' The maximum size is unbounded in both directions, so only the desired and minimum
            ' sizes constrain the result.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(6.0F),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' A separate plan is built for the viewport passed in here, so content size can be queried
        ''' for sizes other than the one the last paint used.
        ''' </summary>
        Friend Function GetDesiredScrollContentSize(ByVal context As DRAVOLIOSizeContext, ByVal viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim measuredLayoutPlan As DRAVOLIOListViewLayoutPlan = DRAVOLIOListViewLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(sizeContext.IntegrationContext, viewportSize, SizeIntent, DRAVOLIOListViewLayoutPlan.Thresholds),
                _viewMode,
                _rowHeightDip,
                _headerHeightDip,
                _itemIconSizeDip)

            Dim contentWidth As Single = ResolveContentWidthDip(sizeContext, viewportSize, measuredLayoutPlan)
            Dim contentHeight As Single = ResolveContentHeightDip(viewportSize, measuredLayoutPlan)
            Return New SKSize(contentWidth, contentHeight)
        End Function

        Private Function ResolveIntrinsicViewportSize(ByVal context As DRAVOLIOSizeContext, ByVal preferredHeight As Single) As SKSize
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewViewportSize(context.AvailableSize.Width, preferredHeight)
        End Function

        Private Function ResolvePreferredViewportHeight(ByVal plan As DRAVOLIOListViewLayoutPlan) As Single
            ' Plan pixel values are converted back to DIP; for example, RowHeightPx 56 at Dpi 2
            ' gives 28 DIP, and a missing or non-positive Dpi counts as 1.
            Dim dpi As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
            Dim rowDip As Single = If(plan Is Nothing, _rowHeightDip, plan.RowHeightPx / dpi)
            Dim headerDip As Single = If(plan Is Nothing, _headerHeightDip, plan.HeaderHeightPx / dpi)
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewPreferredViewportHeight(
                _items.Count,
                rowDip,
                _viewMode = DRAVOLIOListViewMode.Details,
                headerDip)
        End Function

        ''' <summary>
        ''' Without a layout context, the size context gets an infinite available size, default
        ''' density and a scale of 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        Private Function ResolveContentWidthDip(ByVal context As DRAVOLIOSizeContext, ByVal viewportSize As SKSize, ByVal plan As DRAVOLIOListViewLayoutPlan) As Single
            Dim dpi As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
            ' Surface padding is converted from plan pixels to DIP, with 8 DIP used when there is
            ' no plan.
            Dim basePaddingDip As Single = If(plan Is Nothing, 8.0F, plan.SurfacePaddingPx / dpi)
            ' In Details mode, width is the sum of the visible columns, each taken at no less than
            ' its minimum width. For example, columns of 120 (min 80) and 60 (min 80) give 120 +
            ' 80 = 200, plus 8 padding on each side, for 216.
            If _viewMode = DRAVOLIOListViewMode.Details AndAlso _columns.Count > 0 Then
                Dim columnsWidth As Single = 0.0F
                For Each column As DRAVOLIOListViewColumn In _columns
                    If column IsNot Nothing AndAlso column.Visible Then
                        columnsWidth += Math.Max(column.MinWidthDip, column.WidthDip)
                    End If
                Next
                ' When every column is hidden or the summed width is zero, the code falls through
                ' to measuring item text.
                If columnsWidth > 0.0F Then
                    Return columnsWidth + (basePaddingDip * 2.0F)
                End If
            End If

            ' Each item's text is measured unwrapped in Body style, so the cost grows linearly
            ' with the item count on every measure.
            Dim maxTextWidth As Single = 0.0F
            For Each item As DRAVOLIOListViewItem In _items
                If item Is Nothing Then Continue For
                Dim textSize As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    item.Text,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    Single.PositiveInfinity,
                    False)
                maxTextWidth = Math.Max(maxTextWidth, textSize.Size.Width)
            Next

            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewTextContentWidth(viewportSize.Width, maxTextWidth)
        End Function

    End Class

End Namespace
