' Implements the list view's core state: it estimates content height per view mode and offers a
' fluent setup surface that returns the same instance. It manages item and column ownership and
' their change notifications, wires icon-resolver invalidation, lazily builds the scroll adapter
' and row painter, runs the row-selection animation, and cleans up on detach, cancel and dispose.
' Item mutations call MarkItemCollectionChanged, which stops selection motion, bumps the
' collection revision and dirties the selection snapshot, and then InvalidateVisual. Icon
' invalidations set a pending flag that is flushed only once runtime services are bound, so icon
' changes raised before binding are held until BindControlRuntimeServices or OnAttached.
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Performance
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Input
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Scroll
Imports SkiaSharp
Imports General = Privarex.UI.General

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOListView
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract
        Implements IMASLayoutParticipant
        Implements IMASControlRuntimeServicesConsumer

        ' ── Core state ───────────────────────────────────────────

        Private Function ResolveContentHeightDip(ByVal viewportSize As SKSize, ByVal plan As DRAVOLIOListViewLayoutPlan) As Single
            ' Returns the scrollable content height in DIPs. When a layout plan exists, its pixel
            ' sizes are divided by its DPI; otherwise fixed DIP fallbacks are used. An empty list
            ' short-circuits to zero.
            If _items.Count <= 0 Then
                Return 0.0F
            End If

            ' A missing plan or a non-positive DPI falls back to 1, so the pixel-to-DIP divisions
            ' below never divide by zero.
            Dim dpi As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
            ' Without a plan, the row height has a floor of 28 DIP (a _rowHeightDip of 20 gives
            ' 28). With a plan, 48 px at DPI 1.5 gives 32 DIP.
            Dim rowDip As Single = If(plan Is Nothing, System.Math.Max(28.0F, _rowHeightDip), plan.RowHeightPx / dpi)
            ' Without a plan, Max(28, 30) makes the group header height always 30 DIP.
            Dim groupHeaderDip As Single = If(plan Is Nothing, System.Math.Max(28.0F, 30.0F), plan.GroupHeaderRowHeightPx / dpi)
            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Dim tileWidthDip As Single = If(plan Is Nothing, 104.0F, plan.LargeIconTileSizePx.Width / dpi)
                    Dim tileHeightDip As Single = If(plan Is Nothing, 104.0F, plan.LargeIconTileSizePx.Height / dpi)
                    Dim columns As Integer = 1
                    ' Columns stay at 1 unless the viewport is wider than one tile. Example: width
                    ' 330 and tile 104 give Floor(3.17) = 3 columns, so 10 items need Ceiling(10 /
                    ' 3) = 4 rows, which is 4 * 104 = 416 DIP.
                    If viewportSize.Width > tileWidthDip Then columns = System.Math.Max(1, CInt(System.Math.Floor(viewportSize.Width / tileWidthDip)))
                    Return CInt(System.Math.Ceiling(_items.Count / columns)) * tileHeightDip

                Case DRAVOLIOListViewMode.Tiles
                    ' Tiles mode gives every item, group headers included, the same tile row
                    ' height. Without a plan that height is at least 68 DIP.
                    Dim tileRowHeightDip As Single = If(plan Is Nothing, System.Math.Max(68.0F, CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Large)), plan.TileRowHeightPx / dpi)
                    Return _items.Count * tileRowHeightDip

                ' Details and List sum a height for each item, so group headers can differ from
                ' rows. A null item counts as a normal row. Example with no plan and 28 DIP rows:
                ' three rows plus one header give 3 * 28 + 30 = 114.
                Case DRAVOLIOListViewMode.Details, DRAVOLIOListViewMode.List
                    Dim contentHeight As Single = 0.0F
                    For Each item In _items
                        contentHeight += If(item IsNot Nothing AndAlso item.IsGroupHeader, groupHeaderDip, rowDip)
                    Next
                    Return contentHeight
            End Select

            ' Any other view mode falls back to a uniform row height per item.
            Return _items.Count * rowDip
        End Function

        Public Shared Function Create() As DRAVOLIOListView
            Return New DRAVOLIOListView()
        End Function

        ''' <summary>
        ''' Returns a list view with standard default settings.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOListView
            ' The chained calls go through the view mode, chrome and icon size properties on a
            ' fresh instance.
            Return Create().
                WithViewMode(DRAVOLIOListViewMode.List).
                WithChrome(DRAVOLIOListViewChromeMode.Standalone).
                WithIconSizeMode(DRAVOLIOListTreeIconSizeMode.Large)
        End Function

        ''' <summary>
        ''' Writes the local layout bounds directly and returns the instance, so it can appear in a
        ''' fluent chain.
        ''' </summary>
        Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOListView
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOListView
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOListView
            ' Negative sizes are clamped to zero so Right is never left of Left. Example: (10, 20,
            ' -5, 40) gives the rect 10,20,10,60.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + System.Math.Max(0.0F, width), y + System.Math.Max(0.0F, height)))
            Return Me
        End Function

        ''' <summary>
        ''' Assigns through the ViewMode property rather than the backing field, so whatever the
        ''' setter does also runs on the fluent path; the other With* setters follow the same
        ''' pattern.
        ''' </summary>
        Public Function WithViewMode(ByVal mode As DRAVOLIOListViewMode) As DRAVOLIOListView
            ViewMode = mode
            Return Me
        End Function

        Public Function WithDetailsView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.Details)
        End Function

        Public Function WithListView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.List)
        End Function

        Public Function WithTilesView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.Tiles)
        End Function

        Public Function WithLargeIconsView() As DRAVOLIOListView
            Return WithViewMode(DRAVOLIOListViewMode.LargeIcon)
        End Function

        Public Function WithChrome(ByVal mode As DRAVOLIOListViewChromeMode) As DRAVOLIOListView
            ChromeMode = mode
            Return Me
        End Function

        Public Function StandaloneChrome() As DRAVOLIOListView
            Return WithChrome(DRAVOLIOListViewChromeMode.Standalone)
        End Function

        Public Function EmbeddedChrome() As DRAVOLIOListView
            Return WithChrome(DRAVOLIOListViewChromeMode.Embedded)
        End Function

        Public Function TransparentChrome() As DRAVOLIOListView
            Return WithChrome(DRAVOLIOListViewChromeMode.Transparent)
        End Function

        Public Function WithHeaderHeight(ByVal valueDip As Single) As DRAVOLIOListView
            HeaderHeightDip = valueDip
            Return Me
        End Function

        Public Function WithIconSizeMode(ByVal mode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOListView
            IconSizeMode = mode
            Return Me
        End Function

        Public Function WithRowHeight(ByVal valueDip As Single) As DRAVOLIOListView
            RowHeightDip = valueDip
            Return Me
        End Function

        Public Function WithItemIconSize(ByVal valueDip As Single) As DRAVOLIOListView
            ItemIconSizeDip = valueDip
            Return Me
        End Function

        Public Function WithIconResolver(ByVal resolver As IMASIconResolver,
                                         Optional ByVal ownsResolver As Boolean = False) As DRAVOLIOListView
            SetIconResolver(resolver, ownsResolver)
            Return Me
        End Function

        ''' <summary>
        ''' Replaces the columns, not appends to them. The existing columns are cleared first, so a
        ''' null sequence leaves the view with no columns.
        ''' </summary>
        Public Function WithColumns(ByVal columns As IEnumerable(Of DRAVOLIOListViewColumn)) As DRAVOLIOListView
            ClearColumns()
            If columns IsNot Nothing Then
                For Each column In columns
                    AddColumn(column)
                Next
            End If
            Return Me
        End Function

        Public Function AddColumnFluent(ByVal text As String, ByVal widthDip As Single) As DRAVOLIOListView
            AddColumn(text, widthDip)
            Return Me
        End Function

        Public Function AddColumnFluent(ByVal column As DRAVOLIOListViewColumn) As DRAVOLIOListView
            AddColumn(column)
            Return Me
        End Function

        Public Function ClearColumnsFluent() As DRAVOLIOListView
            ClearColumns()
            Return Me
        End Function

        ''' <summary>
        ''' Sort state is set through SetSortState, so any range handling for columnIndex happens
        ''' there.
        ''' </summary>
        Public Function WithSort(ByVal columnIndex As Integer,
                                 ByVal direction As DRAVOLIOListViewSortDirection) As DRAVOLIOListView
            SetSortState(columnIndex, direction)
            Return Me
        End Function

        Public Function WithoutSort() As DRAVOLIOListView
            ClearSortState()
            Return Me
        End Function

        Public Function WithItems(ByVal items As IEnumerable(Of DRAVOLIOListViewItem)) As DRAVOLIOListView
            SetItemsFrom(items)
            Return Me
        End Function

        ''' <summary>
        ''' Replaces all items with plain text items. A null sequence leaves the list empty.
        ''' </summary>
        Public Function WithTextItems(ByVal items As IEnumerable(Of String)) As DRAVOLIOListView
            ClearItems()
            If items IsNot Nothing Then
                For Each text In items
                    AddItem(text)
                Next
            End If
            Return Me
        End Function

        Public Function Add(ByVal text As String) As DRAVOLIOListView
            AddItem(text)
            Return Me
        End Function

        Public Function Add(ByVal item As DRAVOLIOListViewItem) As DRAVOLIOListView
            AddItem(item)
            Return Me
        End Function

        ''' <summary>
        ''' Appends directly to _items instead of calling AddItem per element. It therefore attaches
        ''' ownership and counts group headers itself, and then marks the collection changed and
        ''' invalidates once for the whole batch. Null elements are skipped, and nothing is marked
        ''' if nothing was added.
        ''' </summary>
        Public Function AddRange(ByVal items As IEnumerable(Of DRAVOLIOListViewItem)) As DRAVOLIOListView
            If items Is Nothing Then Return Me
            Dim changed As Boolean = False
            For Each item In items
                If item Is Nothing Then Continue For
                AttachItemToThis(item)
                _items.Add(item)
                If item.IsGroupHeader Then _groupHeaderCount += 1
                changed = True
            Next
            If changed Then
                MarkItemCollectionChanged()
                InvalidateVisual()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Wraps each enumerated string in a new item and appends it directly, with one
        ''' collection-changed mark and one repaint for the batch. _groupHeaderCount is not touched
        ''' here.
        ''' </summary>
        Public Function AddTextRange(ByVal items As IEnumerable(Of String)) As DRAVOLIOListView
            If items Is Nothing Then Return Me
            Dim changed As Boolean = False
            For Each text In items
                Dim item As New DRAVOLIOListViewItem(text)
                AttachItemToThis(item)
                _items.Add(item)
                changed = True
            Next
            If changed Then
                MarkItemCollectionChanged()
                InvalidateVisual()
            End If
            Return Me
        End Function

        Public Function AddGroupHeader(ByVal text As String) As DRAVOLIOListView
            AddItem(DRAVOLIOListViewItem.CreateGroupHeader(text))
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOListView
            ClearItems()
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the SelectedIndex property, so any clamping or change event comes from its
        ''' setter.
        ''' </summary>
        Public Function SelectIndex(ByVal index As Integer) As DRAVOLIOListView
            SelectedIndex = index
            Return Me
        End Function

        ''' <summary>
        ''' Starts the search at index 0 through FindNextSelectable, so leading entries that cannot
        ''' be selected are passed over. An empty list clears the selection to -1.
        ''' </summary>
        Public Function SelectFirstItem() As DRAVOLIOListView
            If _items.Count > 0 Then
                SelectedIndex = FindNextSelectable(0)
            Else
                SelectedIndex = -1
            End If
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOListView
            SelectedIndex = -1
            Return Me
        End Function

        Friend Function OnSelectionChanged(ByVal handler As EventHandler) As DRAVOLIOListView
            If handler IsNot Nothing Then AddHandler SelectedIndexChanged, handler
            Return Me
        End Function

        ''' <summary>
        ''' The lambda reads SelectedIndex and SelectedItem when the event fires, not at
        ''' registration. Because the lambda is not kept, this subscription cannot be removed later.
        ''' </summary>
        Friend Function OnSelectionChanged(ByVal action As Action(Of DRAVOLIOListView, Integer, DRAVOLIOListViewItem)) As DRAVOLIOListView
            If action Is Nothing Then Return Me
            AddHandler SelectedIndexChanged,
                Sub(sender, e)
                    action(Me, SelectedIndex, SelectedItem)
                End Sub
            Return Me
        End Function

        Friend Function OnItemActivated(ByVal handler As EventHandler) As DRAVOLIOListView
            If handler IsNot Nothing Then AddHandler ItemActivated, handler
            Return Me
        End Function

        ''' <summary>
        ''' The activated item is reported as the current SelectedItem at the time the event fires.
        ''' </summary>
        Friend Function OnItemActivated(ByVal action As Action(Of DRAVOLIOListView, DRAVOLIOListViewItem)) As DRAVOLIOListView
            If action Is Nothing Then Return Me
            AddHandler ItemActivated,
                Sub(sender, e)
                    action(Me, SelectedItem)
                End Sub
            Return Me
        End Function

        Friend Function OnColumnHeaderClicked(ByVal handler As EventHandler(Of DRAVOLIOListViewColumnClickEventArgs)) As DRAVOLIOListView
            If handler IsNot Nothing Then AddHandler ColumnHeaderClicked, handler
            Return Me
        End Function

        Friend Function OnColumnHeaderClicked(ByVal action As Action(Of DRAVOLIOListView, Integer, DRAVOLIOListViewSortDirection)) As DRAVOLIOListView
            If action Is Nothing Then Return Me
            AddHandler ColumnHeaderClicked,
                Sub(sender, e)
                    ' Event args of Nothing are ignored, so the action only runs when column and
                    ' direction are available.
                    If e IsNot Nothing Then action(Me, e.ColumnIndex, e.Direction)
                End Sub
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOListView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Detaches first, so a resolver swap never leaves two subscriptions. Only resolvers that
        ''' also implement IMASIconInvalidationSource get an IconChanged handler.
        ''' </summary>
        Private Sub AttachIconResolverEvents()
            DetachIconResolverEvents()
            _iconInvalidationSource = TryCast(_iconResolver, IMASIconInvalidationSource)
            If _iconInvalidationSource IsNot Nothing Then
                AddHandler _iconInvalidationSource.IconChanged, AddressOf OnIconChanged
            End If
        End Sub

        Private Sub DetachIconResolverEvents()
            If _iconInvalidationSource IsNot Nothing Then
                Try
                    ' A failure while unsubscribing is swallowed, and the field is still cleared
                    ' below, so the reference is released either way.
                    RemoveHandler _iconInvalidationSource.IconChanged, AddressOf OnIconChanged
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "DetachIconResolverEvents")
                End Try
                _iconInvalidationSource = Nothing
            End If
        End Sub

        Friend Sub BindControlRuntimeServices(ByVal services As DRAVOLIOControlRuntimeServices)
            ' On unbinding, any live scroll interaction is cancelled first, because scroll-repeat
            ' posting needs the services that are going away.
            If services Is Nothing AndAlso _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If
            _runtimeServices = services
            ' Runs any icon invalidation queued while no services were bound.
            FlushPendingIconInvalidation()
        End Sub

        Private Sub IMASControlRuntimeServicesConsumer_BindControlRuntimeServices(ByVal services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            BindControlRuntimeServices(services)
        End Sub

        ''' <summary>
        ''' Sets the pending flag before flushing. If no services are bound yet, the flag survives
        ''' until a later bind or attach.
        ''' </summary>
        Private Sub OnIconChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            _pendingIconInvalidation = True
            FlushPendingIconInvalidation()
        End Sub

        Private Sub FlushPendingIconInvalidation()
            If Not _pendingIconInvalidation OrElse _runtimeServices Is Nothing Then Return
            ' Repaints through the UI thread. The flag is cleared only inside the posted callback,
            ' so each IconChanged that arrives while services are bound posts its own callback.
            _runtimeServices.PostToUiThread(Sub()
                                                _pendingIconInvalidation = False
                                                InvalidateVisual()
                                            End Sub,
                                            "DRAVOLIOListView.IconChanged")
        End Sub

        ''' <summary>
        ''' Always unsubscribes first. A resolver the list does not own is only dropped. An owned
        ''' resolver is disposed when it is IDisposable, and any exception from Dispose is
        ''' swallowed.
        ''' </summary>
        Private Sub DisposeOwnedIconResolver()
            DetachIconResolverEvents()
            If Not _ownsIconResolver Then
                _iconResolver = Nothing
                Return
            End If

            Dim disposable As System.IDisposable = TryCast(_iconResolver, System.IDisposable)
            If disposable IsNot Nothing Then
                Try
                    disposable.Dispose()
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "DisposeOwnedIconResolver")
                End Try
            End If

            _iconResolver = Nothing
        End Sub

        ''' <summary>
        ''' Rebinds <paramref name="item"/> ownership to this container.
        ''' </summary>
        Private Sub AttachItemToThis(ByVal item As DRAVOLIOListViewItem)
            If item IsNot Nothing Then
                item.AttachOwner(Me)
            End If
        End Sub

        ''' <summary>
        ''' Clears each item's owner back-reference, skipping null entries, so the items no longer
        ''' point at this list.
        ''' </summary>
        Private Sub DetachAllItems()
            For Each item In _items
                If item IsNot Nothing Then
                    item.AttachOwner(Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rescans all items to rebuild _groupHeaderCount from scratch, ignoring null entries. It
        ''' is used where an item's state changed in place and incremental counting is not possible.
        ''' </summary>
        Private Sub RecountGroupHeaders()
            Dim count As Integer = 0
            For Each item In _items
                If item IsNot Nothing AndAlso item.IsGroupHeader Then count += 1
            Next
            _groupHeaderCount = count
        End Sub

        ''' <summary>
        ''' Rebinds <paramref name="column"/> ownership to this container.
        ''' </summary>
        Private Sub AttachColumnToThis(ByVal column As DRAVOLIOListViewColumn)
            If column IsNot Nothing Then
                column.AttachOwner(Me)
            End If
        End Sub

        Private Sub DetachAllColumns()
            For Each column In _columns
                If column IsNot Nothing Then
                    column.AttachOwner(Nothing)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Items not in _items are ignored, so an item still pointing at this list after removal
        ''' causes no repaint. Contains is a linear scan of the list.
        ''' </summary>
        Friend Sub NotifyItemVisualChanged(ByVal item As DRAVOLIOListViewItem)
            If item IsNot Nothing AndAlso _items.Contains(item) Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' A change in selectability can change the header count and which indices are valid. The
        ''' method recounts headers, bumps the collection revision, then re-normalizes the selection
        ''' against the enabled items. When that clamps the selection, SelectedIndexChanged is
        ''' raised after the repaint request.
        ''' </summary>
        Friend Sub NotifyItemSelectableStateChanged(ByVal item As DRAVOLIOListViewItem)
            If item IsNot Nothing AndAlso _items.Contains(item) Then
                RecountGroupHeaders()
                MarkItemCollectionChanged()
                Dim selectionClamped As Boolean = _selection.NormalizeAfterItemsChanged(_items.Count, AddressOf IsItemEnabled)
                If selectionClamped Then MarkSelectionSnapshotDirty()
                InvalidateVisual()
                If selectionClamped Then
                    RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                End If
            End If
        End Sub

        Friend Sub NotifyColumnVisualChanged(ByVal column As DRAVOLIOListViewColumn)
            If column IsNot Nothing AndAlso _columns.Contains(column) Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Drops the cached header column rects so hit tests cannot use stale geometry, and bumps
        ''' the layout revision. During an active drag the resize state is kept so the drag
        ''' continues; otherwise resize hover, double-click memory and cursor are all reset.
        ''' </summary>
        Friend Sub NotifyColumnLayoutChanged(ByVal column As DRAVOLIOListViewColumn)
            If column IsNot Nothing AndAlso _columns.Contains(column) Then
                _lastHeaderColumnRectsPx.Clear()
                MarkListViewLayoutChanged()
                If _columnResize.IsDragging Then
                    InvalidateVisual()
                    Return
                End If
                _columnResize.Reset()
                ResetHeaderResizeClickMemory()
                ResetResizeCursor()
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Ensures the runtime scroll adapter and row painter are initialized.
        ''' </summary>
        Private Sub EnsureRuntime(ByVal ctx As DRAVOLIOThemeContext)
            ' Creates the scroll adapter once, using the theme context and this class's repaint
            ' and UI-thread posting callbacks; later calls only refresh its theme context. The row
            ' painter is rebuilt whenever the typography instance changes, compared by reference,
            ' and the old painter is disposed with failures swallowed.
            If ctx Is Nothing Then Return
            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx,
                                               AddressOf InvalidateVisual,
                                               10.0F,
                                               36.0F,
                                               AddressOf PostListViewScrollRepeatToUiThread)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If
            If _rowPainter Is Nothing OrElse Not ReferenceEquals(_lastTypography, ctx.Typography) Then
                Try
                    _rowPainter?.Dispose()
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, "EnsureRuntime")
                End Try
                _rowPainter = New ListRowPainter(ctx.Typography)
                _lastTypography = ctx.Typography
            End If
        End Sub

        ''' <summary>
        ''' Posts the scroll repeat action to the UI thread through the runtime services binding.
        ''' </summary>
        Private Function PostListViewScrollRepeatToUiThread(ByVal action As Action) As Boolean
            ' Returns False when there is no action or no bound services, so the scroll adapter
            ' can tell the repeat was not scheduled.
            If action Is Nothing Then Return False
            If _runtimeServices Is Nothing Then Return False
            Return _runtimeServices.PostToUiThread(action, "DRAVOLIOListView.ScrollRepeatClock")
        End Function

        ''' <summary>
        ''' Any running motion is stopped first. No animation runs when either index is negative or
        ''' both are equal; progress is then pinned at 1 so the final state renders immediately.
        ''' </summary>
        Private Sub StartSelectionMotion(ByVal previousIndex As Integer, ByVal nextIndex As Integer)
            StopSelectionMotion()
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            _selectionMotionFromIndex = previousIndex
            _selectionMotionToIndex = nextIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            ' When the transition plan says not to animate, completion runs at once, which sets
            ' progress to 1 and clears the motion flag.
            If Not plan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints per frame, feeds progress through ApplySelectionMotionFrame, and
            ' clears itself through CompleteSelectionMotionFrame when it finishes.
            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOListView.RowSelection",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplySelectionMotionFrame,
                AddressOf CompleteSelectionMotionFrame,
                Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Frame values are clamped into the 0..1 range before they are stored as selection
            ' progress.
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                ' The runner is disposed, and progress is reset to 1 so painting shows the final
                ' selection without a partial transition.
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If
            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            ' Motion counts as active only while the flag is set and the runner still reports that
            ' it is running.
            Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' Interpolates each edge linearly after clamping progress. Example: from (0,0,100,20) to
        ''' (0,40,100,60) at 0.25 gives top 10 and bottom 30.
        ''' </summary>
        Private Function LerpRect(ByVal fromRect As SKRect, ByVal toRect As SKRect, ByVal progress As Single) As SKRect
            Dim t As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(
                fromRect.Left + (toRect.Left - fromRect.Left) * t,
                fromRect.Top + (toRect.Top - fromRect.Top) * t,
                fromRect.Right + (toRect.Right - fromRect.Right) * t,
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * t)
        End Function

        ''' <summary>
        ''' The out rect is Empty whenever the method returns False. LargeIcon mode resolves tile
        ''' geometry; every other mode uses linear row geometry.
        ''' </summary>
        Private Function TryResolveSelectionMotionRectPx(ByVal index As Integer,
                                                         ByVal dpi As Single,
                                                         ByRef itemRect As SKRect) As Boolean
            itemRect = SKRect.Empty
            If index < 0 OrElse index >= _items.Count Then Return False

            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Return TryResolveLargeIconTileRectPx(index, dpi, itemRect)
                Case Else
                    Return TryResolveLinearRowRectPx(index, dpi, itemRect)
            End Select
        End Function

        Private Sub MarkItemCollectionChanged()
            StopSelectionMotion()
            ' Wraps to 0 at Integer.MaxValue, because incrementing past it would throw an overflow
            ' exception in checked Visual Basic arithmetic.
            If _itemCollectionRevision = Integer.MaxValue Then
                _itemCollectionRevision = 0
            Else
                _itemCollectionRevision += 1
            End If
            MarkSelectionSnapshotDirty()
        End Sub

        Private Sub MarkListViewLayoutChanged()
            ' Same wrap rule as the collection revision. The early Return keeps the wrapped value
            ' at 0.
            If _layoutRevision = Integer.MaxValue Then
                _layoutRevision = 0
                Return
            End If
            _layoutRevision += 1
        End Sub

        ''' <summary>
        ''' Empty lists and negative indices map to -1, and indices past the end clamp to the last
        ''' item. Example: with 5 items, index 9 gives 4.
        ''' </summary>
        Private Function NormalizeIndex(ByVal index As Integer) As Integer
            If _items.Count <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= _items.Count Then Return _items.Count - 1
            Return index
        End Function

        Private Function GetItemText(ByVal index As Integer) As String
            If index < 0 OrElse index >= _items.Count Then Return String.Empty
            ' Both an out-of-range index and a null Text yield an empty string.
            Return If(_items(index).Text, String.Empty)
        End Function

        Private Sub CancelScrollInteraction()
            _scrollInteraction.Cancel(_scroll)
        End Sub

        Private Shared Function Clamp01(ByVal v As Single) As Single
            ' NaN and both infinities map to 0, not to the nearest bound.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        Private Sub ResetItemClickMemory()
            _itemDoubleClick.Reset()
        End Sub

        Private Sub ResetHeaderResizeClickMemory()
            _headerResizeDoubleClick.Reset()
        End Sub

        Private Sub ResetPendingContextMenuRequest()
            ' Returns the pending context-menu state to "nothing pending": no index, not on empty
            ' space, and no point or anchor rect.
            _pendingContextMenuIndex = -1
            _pendingContextMenuIsEmptySpace = False
            _pendingContextMenuPointPx = New SKPoint(0.0F, 0.0F)
            _pendingContextMenuAnchorRectPx = SKRect.Empty
        End Sub

        ''' <summary>
        ''' Attaches the control to its host and flushes any pending icon invalidation.
        ''' </summary>
        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            ' Runs after the base attach so an icon change held while detached can repaint now.
            FlushPendingIconInvalidation()
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Detaches the control from its host and releases list-specific resources.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            ' Clears transient interaction state, such as motion, scroll drag, column resize,
            ' pressed and hover indices, pending context menu and cursor, so a reattach starts
            ' clean.
            MyBase.OnDetached()
            StopSelectionMotion()
            CancelScrollInteraction()
            _columnResize.CancelInteraction()
            _pressedIndex = -1
            _hoverIndex = -1
            ResetPendingContextMenuRequest()
            ResetResizeCursor()
        End Sub

        ''' <summary>
        ''' Cancels every pointer-driven state and repaints only if one of them actually changed.
        ''' The resize cursor is reset unconditionally.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
            Dim changed As Boolean = False
            If _pressedIndex <> -1 Then
                _pressedIndex = -1
                changed = True
            End If
            If _pendingContextMenuIndex <> -1 OrElse _pendingContextMenuIsEmptySpace Then
                ResetPendingContextMenuRequest()
                changed = True
            End If
            If _hoverIndex <> -1 Then
                _hoverIndex = -1
                changed = True
            End If
            If _scrollInteraction.Cancel(_scroll) Then
                changed = True
            End If
            If _columnResize.IsDragging OrElse _columnResize.HoverColumnIndex <> -1 Then
                _columnResize.CancelInteraction()
                changed = True
            End If
            ResetResizeCursor()
            If changed Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
            ' Losing host focus ends any inline rename first, then clears pointer state the same
            ' way a mouse cancel does.
            If IsInlineRenameActive Then
                CancelInlineRename(False)
            End If
            OnMouseCancel(ctx)
        End Sub

        ''' <summary>
        ''' Releases the resources used by the control.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Selection motion is stopped on both dispose paths; the managed resources below are
            ' released only when disposing.
            StopSelectionMotion()
            If disposing Then
                DisposeOwnedIconResolver()
                ' Each resource is released in its own Try, so one failing Dispose does not stop
                ' the others from being released.
                Try
                    _surface.Dispose()
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
                Try
                    _shadow.Dispose()
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
                Try
                    _rowPainter?.Dispose()
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
                Try
                    _scroll?.Dispose()
                Catch ex As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
                _rowPainter = Nothing
                _scroll = Nothing
                _lastTypography = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Handles pointer movement over the control and forwards the interaction.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext,
                                            ByVal ptPx As SKPoint)
            ' Records the input and makes sure the scroll adapter and row painter exist before any
            ' hit testing.
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ListView, "DRAVOLIOListView.OnMouseMove")
            EnsureRuntime(ctx)

            ' An active column drag consumes the whole move. Layout is marked changed only when
            ' the drag actually altered a width.
            If _columnResize.IsDragging Then
                If _columnResize.UpdateDrag(_columns, General.PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                    MarkListViewLayoutChanged()
                    InvalidateVisual()
                End If
                UpdateResizeCursor()
                Return
            End If

            ' Column resize hover is only tracked in Details mode, against the cached header
            ' rects. Other modes just clear any leftover hover.
            If _viewMode = DRAVOLIOListViewMode.Details Then
                If _columnResize.UpdateHover(_lastHeaderRectPx,
                                            _lastHeaderColumnRectsPx,
                                            _columns,
                                            General.PixelSnap.SafeDpi(ctx.Dpi),
                                            ptPx) Then
                    InvalidateVisual()
                End If
            ElseIf _columnResize.ClearHoverOnly() Then
                InvalidateVisual()
            End If
            UpdateResizeCursor()

            ' Scrollbar handling takes precedence, so item hover is not updated while the pointer
            ' is over the scrollbar.
            If HandleScrollbarMove(ptPx) Then Return

            Dim hit As Integer = HitTestItemIndex(ctx, ptPx)
            If hit >= 0 AndAlso hit < _items.Count Then
                ' Null or non-selectable items produce no hover highlight.
                If _items(hit) Is Nothing OrElse Not _items(hit).IsSelectable Then hit = -1
            End If

            ' Only repaints when the hovered index actually changes.
            If _hoverIndex <> hit Then
                _hoverIndex = hit
                InvalidateVisual()
            End If
        End Sub

    End Class
End Namespace
