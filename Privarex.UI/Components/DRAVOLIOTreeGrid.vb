' Draws a scrollable tree grid with SkiaSharp and handles its pointer, wheel and keyboard input.
' Rows form a tree under _roots with a case-insensitive key lookup. Every change to rows,
' expansion, sort or filter calls InvalidateTreeProjection, which bumps _treeRevision so that
' BuildVisibleRows flattens the tree again into the cached list shared by drawing, scrolling and
' navigation. NormalizeViewState keeps the selection on a visible row and the top index around it.
' Each render measures the viewport capacity and records row hit rects for the mouse handlers, and
' selection changes animate a highlight between the old and new rows.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components
    Public NotInheritable Class DRAVOLIOTreeGrid
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Capped at 12 columns. The order here is the order of Values in every row.
        ''' </summary>
        Private ReadOnly _columns As New List(Of TreeGridColumnState)()
        Private ReadOnly _roots As New List(Of TreeGridRowState)()
        ''' <summary>
        ''' Every row in the tree, keyed case-insensitively. Its key set must stay in step with the
        ''' rows reachable from _roots.
        ''' </summary>
        Private ReadOnly _rowLookup As New Dictionary(Of String, TreeGridRowState)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Flattened rows for _visibleRowsCacheRevision, valid only while that equals
        ''' _treeRevision.
        ''' </summary>
        Private ReadOnly _visibleRowsCache As New List(Of VisibleTreeGridRow)()
        ''' <summary>
        ''' Key to index in _visibleRowsCache, compared ordinally, so lookups need the key exactly
        ''' as stored on the row.
        ''' </summary>
        Private ReadOnly _visibleRowIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Filled by DrawRow in draw order and cleared at the start of each grid render.
        ''' </summary>
        Private ReadOnly _rowHits As New List(Of TreeGridRowHit)()

        ''' <summary>
        ''' The manual add methods stop at 384 rows; source rebuilds are not limited by that check.
        ''' </summary>
        Private _rowCount As Integer
        Private _treeRevision As Integer
        ''' <summary>
        ''' -1 never equals a revision, so the first BuildVisibleRows call always flattens the tree.
        ''' </summary>
        Private _visibleRowsCacheRevision As Integer = -1
        Private _title As String = "Tree grid"
        Private _selectedRowKey As String = String.Empty
        Private _hoverRowKey As String = String.Empty
        Private _pressedRowKey As String = String.Empty
        ''' <summary>
        ''' Index into the visible rows of the first row drawn.
        ''' </summary>
        Private _topRowIndex As Integer
        ''' <summary>
        ''' First value column shown; it is clamped whenever the value column rects are computed.
        ''' </summary>
        Private _leftColumnIndex As Integer
        ''' <summary>
        ''' Rows that fit the viewport. Starts at 9 and is replaced by the measured capacity on each
        ''' render.
        ''' </summary>
        Private _rowViewportCapacity As Integer = 9
        Private _contentRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Grid area of the last render; the wheel is claimed only inside it.
        ''' </summary>
        Private _gridRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F



        Private _itemsSource As IMASItemsSource
        ''' <summary>
        ''' Keys of rows built from the source; emptied when the link is cleared.
        ''' </summary>
        Private ReadOnly _sourceStableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private _sourceRevision As Integer = -1
        ''' <summary>
        ''' Set only while ReplaceRowsFromSource runs, to block re-entry and incremental patches.
        ''' </summary>
        Private _isProjectingSource As Boolean
        Private _rowFilterText As String = String.Empty
        Private _sortColumnKey As String = String.Empty
        Private _sortAscending As Boolean = True
        Private _sortByLabel As Boolean = False


        Private _editingRowKey As String = String.Empty
        Private _editingColumnKey As String = String.Empty
        Private _editingOriginalText As String = String.Empty
        Private _editingDraftText As String = String.Empty
        Private _editRevision As Integer

        ''' <summary>
        ''' Runner for the current selection animation, or Nothing when no animation runs.
        ''' </summary>
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _selectionMotionFromRowKey As String = String.Empty
        Private _selectionMotionToRowKey As String = String.Empty
        ''' <summary>
        ''' Position from 0 to 1 of the animated highlight between the from and to rows; 1 when
        ''' idle.
        ''' </summary>
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean

        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOTreeGrid
            ' Sets the normalized title directly, so no layout refresh or repaint is requested.
            Return New DRAVOLIOTreeGrid() With {
                ._title = DRAVOLIOTreeGridPolicy.NormalizeTitle(title)
            }
        End Function


        Public Event TreeGridChanged As EventHandler
        Public Event SelectedRowChanged As EventHandler
        Public Event RowExpandedChanged As EventHandler


        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizes before comparing, so setting an equivalent title does nothing. A
                ' change requests a size layout refresh and a repaint.
                Dim normalized = DRAVOLIOTreeGridPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Exit Property
                End If

                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return _columns.Count
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return _rowCount
            End Get
        End Property

        Public ReadOnly Property VisibleRowCount As Integer
            Get
                ' Flattens the tree if the cache is stale.
                Return BuildVisibleRows().Count
            End Get
        End Property

        Public ReadOnly Property SelectedRowKey As String
            Get
                Return _selectedRowKey
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Built from the total rows, columns and visible rows, and shown in the header
                ' when the plan allows.
                Return DRAVOLIOTreeGridPolicy.BuildSummary(Me.RowCount, Me.ColumnCount, Me.VisibleRowCount)
            End Get
        End Property

        Public ReadOnly Property FirstVisibleRowIndex As Integer
            Get
                ' Clamped between 0 and the last top that still fills the viewport, even if
                ' _topRowIndex is out of range.
                Return Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))
            End Get
        End Property

        Public ReadOnly Property LastVisibleRowIndex As Integer
            Get
                Dim totalVisible = BuildVisibleRows().Count
                ' Returns -1 when nothing is visible. Example: 20 visible rows, first index 5 and
                ' capacity 9 give 13. With 10 rows the first index clamps to 1 and the result is
                ' 9.
                If totalVisible <= 0 Then Return -1

                Return Math.Min(totalVisible - 1, Me.FirstVisibleRowIndex + Math.Max(1, _rowViewportCapacity) - 1)
            End Get
        End Property

        Public ReadOnly Property RowViewportCapacity As Integer
            Get
                Return Math.Max(1, _rowViewportCapacity)
            End Get
        End Property

        Public Function GetColumnKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()
            For Each column In _columns
                keys.Add(column.Key)
            Next

            Return New ObjectModel.ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function GetRowKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()
            ' All row keys depth-first, parents before children, including rows in collapsed
            ' branches and rows hidden by the filter.
            CollectRowKeys(_roots, keys)
            Return New ObjectModel.ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddColumn(columnKey As String,
                                  header As String,
                                  Optional widthWeight As Single = 1.0F) As DRAVOLIOTreeGrid
            ' Returns Me for chaining in every case. A thirteenth column, or a key already
            ' present, is ignored without notice; the header and the weight are normalized by the
            ' policy.
            If _columns.Count >= 12 Then Return Me

            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(columnKey, "column", _columns.Count + 1)
            If FindColumn(normalizedKey) IsNot Nothing Then Return Me

            _columns.Add(New TreeGridColumnState(normalizedKey,
                                                 DRAVOLIOTreeGridPolicy.NormalizeColumnHeader(header),
                                                 DRAVOLIOTreeGridPolicy.NormalizeWidthWeight(widthWeight)))
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.AddColumn")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        Public Function AddRootRow(rowKey As String,
                                   label As String,
                                   Optional values As IEnumerable(Of String) = Nothing,
                                   Optional expanded As Boolean = True) As DRAVOLIOTreeGrid
            ' Detaches any items source first, even if the add is then refused, so the grid stops
            ' following the source.
            ClearItemsSourceLinkForManualMutation()

            If _rowCount >= 384 Then Return Me

            ' The add is ignored at 384 rows or for a key already present. The ordinal passed for
            ' normalization is the row count plus one.
            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(rowKey, "row", _rowCount + 1)
            If _rowLookup.ContainsKey(normalizedKey) Then Return Me

            Dim row As New TreeGridRowState(normalizedKey,
                                            DRAVOLIOTreeGridPolicy.NormalizeRowLabel(label),
                                            values,
                                            expanded)
            _roots.Add(row)
            _rowLookup.Add(row.Key, row)
            _rowCount += 1
            ' The first root added to a grid with no selection becomes the selected row.
            If _selectedRowKey.Length = 0 Then _selectedRowKey = row.Key
            ApplyActiveSortToTree()
            InvalidateTreeProjection("DRAVOLIOTreeGrid.AddRootRow")
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.AddRootRow")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Same rules as AddRootRow, and the parent must also exist. The child is appended to the
        ''' parent's Children, and the selection is not changed.
        ''' </summary>
        Public Function AddChildRow(parentRowKey As String,
                                    rowKey As String,
                                    label As String,
                                    Optional values As IEnumerable(Of String) = Nothing,
                                    Optional expanded As Boolean = True) As DRAVOLIOTreeGrid
            ClearItemsSourceLinkForManualMutation()

            If _rowCount >= 384 Then Return Me

            Dim parent = FindRow(parentRowKey)
            If parent Is Nothing Then Return Me

            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(rowKey, "row", _rowCount + 1)
            If _rowLookup.ContainsKey(normalizedKey) Then Return Me

            Dim row As New TreeGridRowState(normalizedKey,
                                            DRAVOLIOTreeGridPolicy.NormalizeRowLabel(label),
                                            values,
                                            expanded)
            row.Parent = parent
            parent.Children.Add(row)
            _rowLookup.Add(row.Key, row)
            _rowCount += 1
            ApplyActiveSortToTree()
            InvalidateTreeProjection("DRAVOLIOTreeGrid.AddChildRow")
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.AddChildRow")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        Public Function ClearRows() As DRAVOLIOTreeGrid
            ' Detaches the source even when there are no rows. Otherwise it drops the whole tree,
            ' the pointer state and any edit, scrolls to the top, and raises SelectedRowChanged
            ' after TreeGridChanged.
            ClearItemsSourceLinkForManualMutation()

            If _roots.Count = 0 Then Return Me

            _roots.Clear()
            _rowLookup.Clear()
            _rowCount = 0
            _selectedRowKey = String.Empty
            _hoverRowKey = String.Empty
            _pressedRowKey = String.Empty
            If IsEditingRow Then
                ClearEditState()
                AdvanceEditRevision()
            End If
            _topRowIndex = 0
            InvalidateTreeProjection("DRAVOLIOTreeGrid.ClearRows")
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.ClearRows")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            RaiseSelectedRowChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Row values are kept, so columns added again show the old values by position. An edit on
        ''' a column is cancelled, and the horizontal offset is reset.
        ''' </summary>
        Public Function ClearColumns() As DRAVOLIOTreeGrid
            If _columns.Count = 0 Then Return Me

            _columns.Clear()
            If _editingColumnKey.Length > 0 Then
                ClearEditState()
                AdvanceEditRevision()
            End If
            _leftColumnIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.ClearColumns")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Expands collapsed ancestors so the row enters the projection, and rebuilds the
        ''' projection only when an expansion changed. SetSelection then scrolls to the row and
        ''' raises SelectedRowChanged when the key changed. Returns True for any known key; if an
        ''' active filter hides the row, NormalizeViewState moves the selection to the first visible
        ''' row.
        ''' </summary>
        Public Function SelectRow(rowKey As String) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            If EnsureAncestorsExpanded(row) Then
                InvalidateTreeProjection("DRAVOLIOTreeGrid.SelectRow")
            End If

            SetSelection(row.Key, True)
            Return True
        End Function

        ''' <summary>
        ''' Expands ancestors like SelectRow but leaves the selection alone and scrolls only as far
        ''' as needed to show the row. Returns False when the row is still not in the projection,
        ''' for example when the filter hides it.
        ''' </summary>
        Public Function EnsureRowVisible(rowKey As String) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            If EnsureAncestorsExpanded(row) Then
                InvalidateTreeProjection("DRAVOLIOTreeGrid.EnsureRowVisible")
            End If

            Dim visible = BuildVisibleRows()
            Dim index = FindVisibleIndex(row.Key, visible)
            If index < 0 Then Return False

            Dim previousTopRowIndex = _topRowIndex
            ' Example: 30 visible rows, capacity 10 and top 0 with the row at index 17 give a new
            ' top of 8, which puts the row on the last line.
            _topRowIndex = EnsureVisibleRowIndex(index, _topRowIndex, visible.Count, _rowViewportCapacity)
            If previousTopRowIndex <> _topRowIndex Then InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Positive values move down. The result is clamped between 0 and the last full-viewport
        ''' top, and the method returns False when nothing moved.
        ''' </summary>
        Public Function ScrollRows(deltaRows As Integer) As Boolean
            If deltaRows = 0 Then Return False

            Dim maxTop = ResolveRowViewportMaxTop()
            Dim previousTopRowIndex = _topRowIndex
            _topRowIndex = Math.Max(0, Math.Min(maxTop, _topRowIndex + deltaRows))
            If previousTopRowIndex = _topRowIndex Then Return False

            InvalidateVisual()
            Return True
        End Function

        Public Function ToggleRow(rowKey As String) As Boolean
            Dim row = FindRow(rowKey)
            ' A leaf row returns False, which OnMouseUp relies on to select the row instead.
            If row Is Nothing OrElse row.Children.Count = 0 Then Return False

            Return SetRowExpanded(row.Key, Not row.Expanded)
        End Function


        ''' <summary>
        ''' Returns False for unknown or leaf rows, and True without any event when the row is
        ''' already in the requested state. A change rebuilds the projection and raises
        ''' RowExpandedChanged before TreeGridChanged.
        ''' </summary>
        Public Function SetRowExpanded(rowKey As String, expanded As Boolean) As Boolean
            Dim row = FindRow(rowKey)
            If row Is Nothing OrElse row.Children.Count = 0 Then Return False

            If row.Expanded = expanded Then Return True

            row.Expanded = expanded
            InvalidateTreeProjection("DRAVOLIOTreeGrid.SetRowExpanded")
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.SetRowExpanded")
            InvalidateVisual()
            RaiseRowExpandedChangedSafe()
            RaiseTreeGridChangedSafe()
            Return True
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOTreeGrid
            Me.Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTreeGrid
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Changes on every InvalidateTreeProjection, so callers can tell whether a snapshot still
        ''' matches the projection.
        ''' </summary>
        Friend ReadOnly Property VisibleProjectionRevision As Integer
            Get
                Return _treeRevision
            End Get
        End Property

        ''' <summary>
        ''' Describes the row window a viewer of the given capacity would show; the capacity
        ''' defaults to the current viewport capacity. The first index is clamped only to the last
        ''' visible row, not to the last full window. Example: 25 visible rows, top 20 and capacity
        ''' 9 give first 20, last 24 and five keys. An empty projection gives first 0 and last -1.
        ''' </summary>
        Friend Function CreateRowWindowSnapshot(Optional requestedCapacity As Integer = 0) As DRAVOLIOTreeGridRowWindowSnapshot
            Dim visible = BuildVisibleRows()
            Dim totalVisible = visible.Count
            Dim capacity = Math.Max(1, If(requestedCapacity > 0, requestedCapacity, _rowViewportCapacity))
            If totalVisible <= 0 Then
                Return New DRAVOLIOTreeGridRowWindowSnapshot(0, -1, 0, capacity, _treeRevision, Array.Empty(Of String)())
            End If

            Dim firstIndex = Math.Max(0, Math.Min(_topRowIndex, totalVisible - 1))
            Dim lastIndex = Math.Min(totalVisible - 1, firstIndex + capacity - 1)
            Dim keys As New List(Of String)()
            For index = firstIndex To lastIndex
                Dim item = visible(index)
                If item IsNot Nothing AndAlso item.Row IsNot Nothing Then
                    keys.Add(item.Row.Key)
                End If
            Next

            Return New DRAVOLIOTreeGridRowWindowSnapshot(firstIndex, lastIndex, totalVisible, capacity, _treeRevision, keys)
        End Function

        Friend Function GetRealizedRowKeys(Optional requestedCapacity As Integer = 0) As IReadOnlyList(Of String)
            Return CreateRowWindowSnapshot(requestedCapacity).RealizedRowKeys
        End Function

        ''' <summary>
        ''' True when at least the threshold number of rows is visible, no more than maxRealizedRows
        ''' keys are realized, and the snapshot reports that it covers only part of the visible set.
        ''' </summary>
        Friend Function HasBoundedRowWindow(totalVisibleThreshold As Integer, maxRealizedRows As Integer) As Boolean
            Dim snapshot = CreateRowWindowSnapshot(maxRealizedRows)
            Return snapshot.TotalVisibleRows >= Math.Max(1, totalVisibleThreshold) AndAlso
                   snapshot.RealizedRowCount <= Math.Max(1, maxRealizedRows) AndAlso
                   snapshot.CoversPartialVisibleSet
        End Function

        ''' <summary>
        ''' Always returns True. The next render recomputes the capacity from the row geometry and
        ''' overwrites this value.
        ''' </summary>
        Friend Function SetDiagnosticRowViewportCapacity(capacity As Integer) As Boolean
            Dim normalized = Math.Max(1, capacity)
            If _rowViewportCapacity = normalized Then Return True

            _rowViewportCapacity = normalized
            _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))
            InvalidateVisual()
            Return True
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Independent of content: desired 900 by 500, minimum 600 by 340, width capped at 1360
        ''' with unbounded height, and an inset of 16 on each side. All of these go to the size
        ''' resolver together with the caller's intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As New SKSize(900.0F, 500.0F)
            Dim minSize As New SKSize(600.0F, 340.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize,
                                                minSize,
                                                New SKSize(1360.0F, Single.PositiveInfinity),
                                                intent,
                                                sizeContext,
                                                True,
                                                True,
                                                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                False)
        End Function

        ''' <summary>
        ''' Draws the card surface, header, grid and footer in that order, and skips drawing when
        ''' the snapped bounds are too small. The layout plan from the responsive resolver supplies
        ''' every size and decides which parts are shown; its DPI replaces the snapped one in
        ''' _lastDpi. _rowHits is cleared just before the grid draws, so hit tests see only the rows
        ''' of this frame.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Exit Sub

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi

            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            Dim refinement = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx,
                                                                   bounds,
                                                                   SizeIntent,
                                                                   DRAVOLIOTreeGridLayoutPlan.Thresholds)
            Dim plan = DRAVOLIOTreeGridLayoutPlan.Create(refinement)
            _lastDpi = plan.Dpi

            _primitives.DrawCardSurface(canvas,
                                        ctx,
                                        bounds,
                                        dpi,
                                        ArchitectureContract,
                                        DRAVOLIOCardVisualStyle.Secondary)

            Dim content = PixelSnap.SnapRect(Inset(bounds, plan.ContentInsetPx), dpi)
            ' Kept for OnMouseDown, which consumes presses anywhere inside it.
            _contentRect = content
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Exit Sub

            _rowHits.Clear()

            Dim isRtl = DRAVOLIOTreeGridPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOTreeGridPolicy.ResolveAccentColor(ctx)

            If plan.ShowHeader Then DrawHeader(canvas, ctx, content, plan, accent, isRtl)
            DrawGrid(canvas, ctx, content, plan, accent, isRtl)
            If plan.ShowFooter Then DrawFooter(canvas, ctx, content, plan, isRtl)
        End Sub

        ''' <summary>
        ''' The title fills the header. In RTL it aligns right and the summary moves to the left.
        ''' The summary uses the plan's width but never more than 48 percent of the header.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIOTreeGridLayoutPlan,
                               accent As SKColor,
                               isRtl As Boolean)
            Dim dpi = plan.Dpi
            Dim headerRect As New SKRect(content.Left,
                                         content.Top,
                                         content.Right,
                                         content.Top + plan.HeaderHeightPx)

            Dim titleAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                       ctx,
                                                       _title,
                                                       headerRect,
                                                       dpi,
                                                       DRAVOLIOTextStyle.Title,
                                                       DRAVOLIOTreeGridPolicy.ResolvePrimaryTextColor(ctx),
                                                       titleAlign)

            If plan.ShowHeaderSummary Then
                Dim summaryWidth = Math.Min(plan.SummaryWidthPx, headerRect.Width * 0.48F)
                Dim summaryRect = If(isRtl,
                                     New SKRect(headerRect.Left,
                                                headerRect.Top,
                                                headerRect.Left + summaryWidth,
                                                headerRect.Bottom),
                                     New SKRect(headerRect.Right - summaryWidth,
                                                headerRect.Top,
                                                headerRect.Right,
                                                headerRect.Bottom))
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                           ctx,
                                                           SummaryText,
                                                           summaryRect,
                                                           dpi,
                                                           DRAVOLIOTextStyle.Micro,
                                                           DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx),
                                                           If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
            End If
        End Sub

        ''' <summary>
        ''' The grid area is what remains between the header and the footer and their gaps.
        ''' Background and border use the accent at low alpha; the column headers take a strip at
        ''' the top, and the rows take the rest, inset on all sides.
        ''' </summary>
        Private Sub DrawGrid(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             content As SKRect,
                             plan As DRAVOLIOTreeGridLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            Dim dpi = plan.Dpi
            Dim top = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
            Dim bottom = content.Bottom - plan.FooterHeightPx - plan.FooterGapPx
            Dim gridRect As New SKRect(content.Left, top, content.Right, bottom)
            gridRect = PixelSnap.SnapRect(gridRect, dpi)
            _gridRect = gridRect
            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then Exit Sub

            Using fill As New SKPaint()
                fill.IsAntialias = True
                fill.Style = SKPaintStyle.Fill
                fill.Color = accent.WithAlpha(18)
                canvas.DrawRoundRect(gridRect, 18.0F * dpi, 18.0F * dpi, fill)
            End Using

            Using stroke As New SKPaint()
                stroke.IsAntialias = True
                stroke.Style = SKPaintStyle.Stroke
                stroke.StrokeWidth = Math.Max(1.0F, dpi)
                stroke.Color = accent.WithAlpha(48)
                canvas.DrawRoundRect(gridRect, 18.0F * dpi, 18.0F * dpi, stroke)
            End Using

            Dim headerRect As New SKRect(gridRect.Left,
                                         gridRect.Top,
                                         gridRect.Right,
                                         gridRect.Top + plan.GridHeaderHeightPx)
            DrawColumnHeaders(canvas, ctx, headerRect, plan, accent, isRtl)

            Dim rowsRect As New SKRect(
                gridRect.Left + plan.GridInnerInsetPx,
                headerRect.Bottom + plan.GridInnerInsetPx,
                gridRect.Right - plan.GridInnerInsetPx,
                gridRect.Bottom - plan.GridInnerInsetPx)
            DrawRows(canvas, ctx, rowsRect, plan, accent, isRtl)
        End Sub

        ''' <summary>
        ''' The label column gets a fixed caption. Value headers follow the columns from
        ''' _leftColumnIndex, computed the same way DrawRow computes its cell rects.
        ''' </summary>
        Private Sub DrawColumnHeaders(canvas As SKCanvas,
                                      ctx As DRAVOLIOThemeContext,
                                      headerRect As SKRect,
                                      plan As DRAVOLIOTreeGridLayoutPlan,
                                      accent As SKColor,
                                      isRtl As Boolean)
            Dim dpi = plan.Dpi
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Fill
                paint.Color = accent.WithAlpha(24)
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, paint)
            End Using

            Dim labelRect = GetLabelColumnRect(headerRect, dpi, isRtl)
            Dim textAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                       ctx,
                                                       "Item",
                                                       InsetHorizontal(labelRect, 12.0F * dpi),
                                                       dpi,
                                                       DRAVOLIOTextStyle.Micro,
                                                       DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx),
                                                       textAlign)

            Dim valueRects = GetVisibleValueColumnRects(headerRect,
                                                        labelRect,
                                                        dpi,
                                                        isRtl,
                                                        plan.MaxVisibleValueColumns)
            For visualIndex = 0 To valueRects.Count - 1
                Dim actualIndex = _leftColumnIndex + visualIndex
                If actualIndex >= _columns.Count Then Exit For

                Dim rect = valueRects(visualIndex)
                Dim header = _columns(actualIndex).Header
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                           ctx,
                                                           header,
                                                           InsetHorizontal(rect, 12.0F * dpi),
                                                           dpi,
                                                           DRAVOLIOTextStyle.Micro,
                                                           DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx),
                                                           textAlign)
                DrawVerticalDivider(canvas, rect, dpi, accent, isRtl)
            Next
        End Sub

        Private Sub DrawRows(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             rowsRect As SKRect,
                             plan As DRAVOLIOTreeGridLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            Dim dpi = plan.Dpi
            ' Runs during render so the selection and scroll position are valid for the current
            ' tree before anything is drawn. A top row set by the wheel is kept.
            Dim scrolledTopRowIndex As Integer = _topRowIndex
            NormalizeViewState()
            ' NormalizeViewState can move the top to keep the selection visible. Restoring the
            ' earlier value, clamped to the maximum, keeps the wheel position even when the
            ' selection has scrolled out.
            _topRowIndex = Math.Min(scrolledTopRowIndex, ResolveRowViewportMaxTop())
            Dim visible = BuildVisibleRows()
            If visible.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                           ctx,
                                                           "No rows yet",
                                                           rowsRect,
                                                           dpi,
                                                           DRAVOLIOTextStyle.Body,
                                                           DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                                                           TypographyTextPrimitives.TextAlign.Center)
                Exit Sub
            End If

            Dim rowHeight = plan.RowHeightPx
            Dim rowGap = plan.RowGapPx
            Dim labelRect = GetLabelColumnRect(rowsRect, dpi, isRtl)
            Dim valueRects = GetVisibleValueColumnRects(rowsRect,
                                                        labelRect,
                                                        dpi,
                                                        isRtl,
                                                        plan.MaxVisibleValueColumns)

            ' Rows that fit, counting a gap between rows but none after the last. Example: a 400
            ' px area with 36 px rows and 4 px gaps gives floor(404 / 40) = 10, which is then
            ' capped by plan.MaxVisibleRows.
            Dim capacity As Integer = Math.Max(1, CInt(Math.Floor((rowsRect.Height + rowGap) / (rowHeight + rowGap))))
            Dim previousCapacity = _rowViewportCapacity
            _rowViewportCapacity = Math.Max(1, Math.Min(plan.MaxVisibleRows, capacity))

            ' A new capacity brings the selected row back into view; otherwise the top row set by
            ' the wheel is kept.
            If _rowViewportCapacity <> previousCapacity Then
                ' When the selection is not visible, FindVisibleIndex returns -1 and
                ' EnsureVisibleRowIndex only clamps the top.
                _topRowIndex = EnsureVisibleRowIndex(FindVisibleIndex(_selectedRowKey, visible), _topRowIndex, visible.Count, _rowViewportCapacity)
            End If

            ' Near the end of the list, fewer rows than the capacity are drawn.
            Dim renderCount = Math.Min(_rowViewportCapacity, visible.Count - _topRowIndex)
            If renderCount <= 0 Then Exit Sub

            For i = 0 To renderCount - 1
                Dim item = visible(_topRowIndex + i)
                Dim top = rowsRect.Top + i * (rowHeight + rowGap)
                Dim rowRect = PixelSnap.SnapRect(New SKRect(rowsRect.Left, top, rowsRect.Right, top + rowHeight), dpi)
                DrawRow(canvas, ctx, rowRect, labelRect, valueRects, dpi, accent, isRtl, item)
            Next

            ' The overlay draws last, so the moving highlight sits above the rows.
            DrawSelectionMotionOverlay(canvas,
                                       rowsRect,
                                       visible,
                                       rowHeight,
                                       rowGap,
                                       dpi,
                                       accent,
                                       isRtl)
        End Sub

        ''' <summary>
        ''' Paints one row: background by state, the selection border and side bar, depth guides,
        ''' expander, label and value cells. It also records the row's hit rects.
        ''' </summary>
        Private Sub DrawRow(canvas As SKCanvas,
                            ctx As DRAVOLIOThemeContext,
                            rowRect As SKRect,
                            labelTemplate As SKRect,
                            valueTemplates As List(Of SKRect),
                            dpi As Single,
                            accent As SKColor,
                            isRtl As Boolean,
                            item As VisibleTreeGridRow)
            Dim row = item.Row
            Dim selected = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal)
            ' While the row is an endpoint of a running selection animation its static highlight
            ' is suppressed, because the overlay draws it.
            If selected AndAlso IsSelectionMotionEndpoint(row.Key) Then selected = False

            Dim hovered = String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal)
            Dim pressed = String.Equals(row.Key, _pressedRowKey, StringComparison.Ordinal)
            Dim editing = String.Equals(row.Key, _editingRowKey, StringComparison.Ordinal)

            ' Later assignments win, so the fill priority is pressed, then hovered, then editing,
            ' then selected.
            Dim fill = SKColors.Transparent
            If selected Then fill = accent.WithAlpha(78)
            If editing Then fill = accent.WithAlpha(96)
            If hovered Then fill = accent.WithAlpha(34)
            If pressed Then fill = accent.WithAlpha(58)

            If fill.Alpha > 0 Then
                Using paint As New SKPaint()
                    paint.IsAntialias = True
                    paint.Style = SKPaintStyle.Fill
                    paint.Color = fill
                    canvas.DrawRoundRect(rowRect, 12.0F * dpi, 12.0F * dpi, paint)
                End Using
            End If

            If selected OrElse editing Then
                Using stroke As New SKPaint()
                    stroke.IsAntialias = True
                    stroke.Style = SKPaintStyle.Stroke
                    stroke.StrokeWidth = Math.Max(1.0F, dpi)
                    stroke.Color = accent.WithAlpha(If(editing, CByte(210), CByte(150)))
                    canvas.DrawRoundRect(rowRect, 12.0F * dpi, 12.0F * dpi, stroke)
                End Using

                Dim indicatorRect = If(isRtl,
                                       New SKRect(rowRect.Right - 4.0F * dpi,
                                                  rowRect.Top + 7.0F * dpi,
                                                  rowRect.Right - 2.0F * dpi,
                                                  rowRect.Bottom - 7.0F * dpi),
                                       New SKRect(rowRect.Left + 2.0F * dpi,
                                                  rowRect.Top + 7.0F * dpi,
                                                  rowRect.Left + 4.0F * dpi,
                                                  rowRect.Bottom - 7.0F * dpi))

                Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(editing, CByte(245), CByte(225)))}
                    canvas.DrawRoundRect(indicatorRect, 2.0F * dpi, 2.0F * dpi, paint)
                End Using
            End If

            Dim labelRect = New SKRect(labelTemplate.Left, rowRect.Top, labelTemplate.Right, rowRect.Bottom)
            ' Each depth level shifts the expander by 18 units. Example at DPI 1 and depth 2: the
            ' indent is 36, the expander spans left + 48 to left + 62, and the label text starts
            ' at left + 68.
            Dim indent = item.Depth * 18.0F * dpi
            Dim expanderSize = 14.0F * dpi
            Dim expanderLeft = If(isRtl,
                                  labelRect.Right - 12.0F * dpi - indent - expanderSize,
                                  labelRect.Left + 12.0F * dpi + indent)
            Dim expanderRect = PixelSnap.SnapRect(New SKRect(expanderLeft,
                                                            rowRect.MidY - expanderSize * 0.5F,
                                                            expanderLeft + expanderSize,
                                                            rowRect.MidY + expanderSize * 0.5F), dpi)

            DrawTreeDepthGuide(canvas, labelRect, item.Depth, dpi, accent, isRtl)

            If row.Children.Count > 0 Then
                DrawExpander(canvas, expanderRect, dpi, accent, row.Expanded, isRtl)
            End If

            Dim labelGap = expanderSize + 6.0F * dpi
            Dim textRect As SKRect
            If isRtl Then
                textRect = New SKRect(labelRect.Left + 12.0F * dpi,
                                      labelRect.Top,
                                      expanderRect.Left - 6.0F * dpi,
                                      labelRect.Bottom)
            Else
                textRect = New SKRect(expanderRect.Right + 6.0F * dpi,
                                      labelRect.Top,
                                      labelRect.Right - 12.0F * dpi,
                                      labelRect.Bottom)
            End If
            ' Leaf rows get no expander, but their text starts at the same offset, the indent plus
            ' the expander width and gap, so labels line up with those of parent rows.
            If row.Children.Count = 0 Then
                If isRtl Then
                    textRect = New SKRect(labelRect.Left + 12.0F * dpi,
                                          labelRect.Top,
                                          labelRect.Right - 12.0F * dpi - indent - labelGap,
                                          labelRect.Bottom)
                Else
                    textRect = New SKRect(labelRect.Left + 12.0F * dpi + indent + labelGap,
                                          labelRect.Top,
                                          labelRect.Right - 12.0F * dpi,
                                          labelRect.Bottom)
                End If
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                       ctx,
                                                       row.Label,
                                                       textRect,
                                                       dpi,
                                                       DRAVOLIOTextStyle.Body,
                                                       DRAVOLIOTreeGridPolicy.ResolvePrimaryTextColor(ctx),
                                                       If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            ' Cell i shows the value at _leftColumnIndex + i; a row with fewer values shows an
            ' empty cell.
            For i = 0 To valueTemplates.Count - 1
                Dim rect = New SKRect(valueTemplates(i).Left, rowRect.Top, valueTemplates(i).Right, rowRect.Bottom)
                Dim actualIndex = _leftColumnIndex + i
                Dim valueText = String.Empty
                If actualIndex >= 0 AndAlso actualIndex < row.Values.Count Then valueText = row.Values(actualIndex)
                DrawValuePresentation(canvas,
                                      ctx,
                                      rect,
                                      valueText,
                                      dpi,
                                      accent,
                                      isRtl)
                DrawVerticalDivider(canvas, rect, dpi, accent, isRtl)
            Next

            ' Hit rects are appended in draw order and match what is on screen in this frame.
            _rowHits.Add(New TreeGridRowHit(row.Key, rowRect, expanderRect))
        End Sub

        ''' <summary>
        ''' Returns the rect where a key's row is drawn in the current window, or an empty rect when
        ''' the key is blank, not visible, or outside the window.
        ''' </summary>
        Private Function ResolveSelectionMotionRowRect(rowKey As String,
                                                       rowsRect As SKRect,
                                                       visibleRows As List(Of VisibleTreeGridRow),
                                                       rowHeight As Single,
                                                       rowGap As Single,
                                                       dpi As Single) As SKRect
            If String.IsNullOrWhiteSpace(rowKey) OrElse visibleRows Is Nothing OrElse visibleRows.Count = 0 Then Return SKRect.Empty

            Dim rowIndex = FindVisibleIndex(rowKey, visibleRows)
            If rowIndex < _topRowIndex OrElse rowIndex >= _topRowIndex + Math.Max(1, _rowViewportCapacity) Then Return SKRect.Empty

            Dim visibleIndex = rowIndex - _topRowIndex
            Dim top = rowsRect.Top + visibleIndex * (rowHeight + rowGap)
            Return PixelSnap.SnapRect(New SKRect(rowsRect.Left, top, rowsRect.Right, top + rowHeight), dpi)
        End Function

        ''' <summary>
        ''' Draws the moving selection highlight, interpolated linearly between the two row rects by
        ''' the current progress. Both rows must lie in the window, or nothing is drawn. Example:
        ''' moving from top 100 to top 180 at progress 0.5 places the highlight at top 140.
        ''' </summary>
        Private Sub DrawSelectionMotionOverlay(canvas As SKCanvas,
                                               rowsRect As SKRect,
                                               visibleRows As List(Of VisibleTreeGridRow),
                                               rowHeight As Single,
                                               rowGap As Single,
                                               dpi As Single,
                                               accent As SKColor,
                                               isRtl As Boolean)
            If canvas Is Nothing OrElse Not IsSelectionMotionActive() Then Exit Sub

            Dim fromRect = ResolveSelectionMotionRowRect(_selectionMotionFromRowKey,
                                                         rowsRect,
                                                         visibleRows,
                                                         rowHeight,
                                                         rowGap,
                                                         dpi)
            Dim toRect = ResolveSelectionMotionRowRect(_selectionMotionToRowKey,
                                                       rowsRect,
                                                       visibleRows,
                                                       rowHeight,
                                                       rowGap,
                                                       dpi)
            If fromRect.IsEmpty OrElse toRect.IsEmpty Then Exit Sub

            Dim progress = Math.Max(0.0F, Math.Min(1.0F, _selectionMotionProgress))
            Dim animatedRect As New SKRect(
                fromRect.Left + (toRect.Left - fromRect.Left) * progress,
                fromRect.Top + (toRect.Top - fromRect.Top) * progress,
                fromRect.Right + (toRect.Right - fromRect.Right) * progress,
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * progress)
            animatedRect = PixelSnap.SnapRect(animatedRect, dpi)

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(78)
            }
                Using stroke As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(150)
                }
                    canvas.DrawRoundRect(animatedRect, 12.0F * dpi, 12.0F * dpi, fill)
                    canvas.DrawRoundRect(animatedRect, 12.0F * dpi, 12.0F * dpi, stroke)
                End Using
            End Using

            Dim indicatorRect = If(isRtl,
                                   New SKRect(animatedRect.Right - 4.0F * dpi,
                                              animatedRect.Top + 7.0F * dpi,
                                              animatedRect.Right - 2.0F * dpi,
                                              animatedRect.Bottom - 7.0F * dpi),
                                   New SKRect(animatedRect.Left + 2.0F * dpi,
                                              animatedRect.Top + 7.0F * dpi,
                                              animatedRect.Left + 4.0F * dpi,
                                              animatedRect.Bottom - 7.0F * dpi))

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(225)
            }
                canvas.DrawRoundRect(indicatorRect, 2.0F * dpi, 2.0F * dpi, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws one vertical line per ancestor level, 18 units apart, starting 12 units in from
        ''' the label edge, matching the indent DrawRow uses.
        ''' </summary>
        Private Sub DrawTreeDepthGuide(canvas As SKCanvas,
                                       labelRect As SKRect,
                                       depth As Integer,
                                       dpi As Single,
                                       accent As SKColor,
                                       isRtl As Boolean)
            If depth <= 0 Then Exit Sub

            Using guide As New SKPaint()
                guide.IsAntialias = True
                guide.Style = SKPaintStyle.Stroke
                guide.StrokeWidth = Math.Max(1.0F, dpi)
                guide.Color = accent.WithAlpha(34)
                For i = 0 To depth - 1
                    Dim x = If(isRtl,
                               labelRect.Right - 12.0F * dpi - i * 18.0F * dpi,
                               labelRect.Left + 12.0F * dpi + i * 18.0F * dpi)
                    canvas.DrawLine(x, labelRect.Top + 7.0F * dpi, x, labelRect.Bottom - 7.0F * dpi, guide)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Status words are drawn as a centered pill, and other text is drawn plain, inset 12
        ''' units. The pill width allows 7 units per character plus 18, at least 44 and at most the
        ''' cell width less 8. Example at DPI 1: done gives 4 * 7 + 18 = 46.
        ''' </summary>
        Private Sub DrawValuePresentation(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          valueRect As SKRect,
                                          valueText As String,
                                          dpi As Single,
                                          accent As SKColor,
                                          isRtl As Boolean)
            Dim text = If(valueText, String.Empty).Trim()
            If IsStatusLikeValue(text) Then
                Dim width = Math.Min(valueRect.Width - 8.0F * dpi, Math.Max(44.0F * dpi, text.Length * 7.0F * dpi + 18.0F * dpi))
                Dim pillRect = If(isRtl,
                                  New SKRect(valueRect.Right - 12.0F * dpi - width,
                                             valueRect.MidY - 10.0F * dpi,
                                             valueRect.Right - 12.0F * dpi,
                                             valueRect.MidY + 10.0F * dpi),
                                  New SKRect(valueRect.Left + 12.0F * dpi,
                                             valueRect.MidY - 10.0F * dpi,
                                             valueRect.Left + 12.0F * dpi + width,
                                             valueRect.MidY + 10.0F * dpi))

                Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(32)
                }
                    canvas.DrawRoundRect(pillRect, 10.0F * dpi, 10.0F * dpi, fill)
                End Using
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                           ctx,
                                                           text,
                                                           pillRect,
                                                           dpi,
                                                           DRAVOLIOTextStyle.Micro,
                                                           DRAVOLIOTreeGridPolicy.ResolvePrimaryTextColor(ctx),
                                                           TypographyTextPrimitives.TextAlign.Center)
            Else
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                           ctx,
                                                           text,
                                                           InsetHorizontal(valueRect, 12.0F * dpi),
                                                           dpi,
                                                           DRAVOLIOTextStyle.Body,
                                                           DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx),
                                                           If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            End If
        End Sub

        ''' <summary>
        ''' Matches a fixed set of words after trimming and lower-casing with the invariant culture;
        ''' blank text never matches.
        ''' </summary>
        Private Shared Function IsStatusLikeValue(value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False

            Select Case value.Trim().ToLowerInvariant()
                Case "ready", "pass", "passed", "active", "done", "draft", "review", "blocked", "risk", "ok"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Draws a filled triangle that points down when expanded; otherwise it points toward the
        ''' end of the reading direction, right in left-to-right and left in RTL.
        ''' </summary>
        Private Sub DrawExpander(canvas As SKCanvas,
                                 rect As SKRect,
                                 dpi As Single,
                                 accent As SKColor,
                                 expanded As Boolean,
                                 isRtl As Boolean)
            Using path As New SKPath()
                If expanded Then
                    path.MoveTo(rect.Left + rect.Width * 0.22F, rect.Top + rect.Height * 0.38F)
                    path.LineTo(rect.Right - rect.Width * 0.22F, rect.Top + rect.Height * 0.38F)
                    path.LineTo(rect.MidX, rect.Bottom - rect.Height * 0.22F)
                ElseIf isRtl Then
                    path.MoveTo(rect.Right - rect.Width * 0.25F, rect.Top + rect.Height * 0.2F)
                    path.LineTo(rect.Left + rect.Width * 0.25F, rect.MidY)
                    path.LineTo(rect.Right - rect.Width * 0.25F, rect.Bottom - rect.Height * 0.2F)
                Else
                    path.MoveTo(rect.Left + rect.Width * 0.25F, rect.Top + rect.Height * 0.2F)
                    path.LineTo(rect.Right - rect.Width * 0.25F, rect.MidY)
                    path.LineTo(rect.Left + rect.Width * 0.25F, rect.Bottom - rect.Height * 0.2F)
                End If
                path.Close()

                Using paint As New SKPaint()
                    paint.IsAntialias = True
                    paint.Style = SKPaintStyle.Fill
                    paint.Color = accent.WithAlpha(190)
                    canvas.DrawPath(path, paint)
                End Using
            End Using
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIOTreeGridLayoutPlan,
                               isRtl As Boolean)
            Dim dpi = plan.Dpi
            Dim footerRect = New SKRect(content.Left,
                                        content.Bottom - plan.FooterHeightPx,
                                        content.Right,
                                        content.Bottom)
            ' An active edit replaces the selection text and names the column being edited, or
            ' label when no column is being edited.
            Dim text = If(_selectedRowKey.Length = 0,
                          "No row selected",
                          "Selected: " & _selectedRowKey)
            If IsEditingRow Then
                Dim editTarget = If(_editingColumnKey.Length = 0, "label", _editingColumnKey)
                text = "Editing " & editTarget & ": " & _editingRowKey
            End If
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                       ctx,
                                                       text,
                                                       footerRect,
                                                       dpi,
                                                       DRAVOLIOTextStyle.Micro,
                                                       DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx),
                                                       If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        ''' <summary>
        ''' Any running animation is stopped first, so only one runner exists. Blank or equal keys
        ''' start nothing. When the motion plan says not to animate, the completion handler runs at
        ''' once and leaves the progress at 1. Otherwise the runner is given InvalidateVisual and
        ''' the frame and completion handlers below.
        ''' </summary>
        Private Sub StartSelectionMotion(previousRowKey As String, nextRowKey As String)
            StopSelectionMotion()

            Dim fromKey = If(previousRowKey, String.Empty).Trim()
            Dim toKey = If(nextRowKey, String.Empty).Trim()
            If fromKey.Length = 0 OrElse toKey.Length = 0 OrElse
               String.Equals(fromKey, toKey, StringComparison.Ordinal) Then
                Exit Sub
            End If

            _selectionMotionFromRowKey = fromKey
            _selectionMotionToRowKey = toKey
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove,
                                                            0.0F,
                                                            1.0F)
            If Not plan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Exit Sub
            End If

            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                                          "DRAVOLIOTreeGrid.Selection",
                                                                          plan,
                                                                          AddressOf InvalidateVisual,
                                                                          AddressOf ApplySelectionMotionFrame,
                                                                          AddressOf CompleteSelectionMotionFrame,
                                                                          Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Exit Sub

            ' Stores the clamped frame value as the progress and repaints.
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Ends the animation but keeps the endpoint keys; IsSelectionMotionActive turns False
        ''' because the runner is dropped.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Disposes the runner and resets all animation state, so the static selection highlight
        ''' shows again.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If

            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            _selectionMotionFromRowKey = String.Empty
            _selectionMotionToRowKey = String.Empty
        End Sub

        ''' <summary>
        ''' All three conditions must hold, so a runner that has stopped counts as inactive even
        ''' before completion is reported.
        ''' </summary>
        Private Function IsSelectionMotionActive() As Boolean
            Return _hasSelectionMotion AndAlso
                   _selectionMotionRunner IsNot Nothing AndAlso
                   _selectionMotionRunner.IsRunning
        End Function

        Private Function IsSelectionMotionEndpoint(rowKey As String) As Boolean
            If Not IsSelectionMotionActive() Then Return False

            Dim key = If(rowKey, String.Empty)
            Return String.Equals(key, _selectionMotionFromRowKey, StringComparison.Ordinal) OrElse
                   String.Equals(key, _selectionMotionToRowKey, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Hover follows the row under the pointer, using the last render's hit rects, and repaints
        ''' only when the hovered row changes.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hit = HitTestRow(ptPx)
            Dim hoverKey = If(hit IsNot Nothing, hit.RowKey, String.Empty)
            If Not String.Equals(_hoverRowKey, hoverKey, StringComparison.Ordinal) Then
                _hoverRowKey = hoverKey
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Handles only the left button. A press on a row records it as pressed and is consumed; a
        ''' press elsewhere is consumed only inside the content rect.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hit = HitTestRow(ptPx)
            If hit IsNot Nothing Then
                _pressedRowKey = hit.RowKey
                InvalidateVisual()
                Return True
            End If

            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' A click completes only when the release is over the same row as the press. Releasing on
        ''' the expander toggles a parent row; on a leaf, ToggleRow fails and the row is selected
        ''' instead. A release elsewhere after a press on a row only clears the pressed look, but is
        ''' still consumed.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim pressKey = _pressedRowKey
            _pressedRowKey = String.Empty
            Dim hit = HitTestRow(ptPx)
            If hit IsNot Nothing AndAlso String.Equals(hit.RowKey, pressKey, StringComparison.Ordinal) Then
                If hit.ExpanderRect.Contains(ptPx.X, ptPx.Y) AndAlso ToggleRow(hit.RowKey) Then
                    Return True
                End If

                SetSelection(hit.RowKey, True)
                Return True
            End If

            If pressKey.Length > 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Losing focus clears the press but keeps the hover.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            _pressedRowKey = String.Empty
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The wheel is claimed only over the grid area and only when more rows are visible than
        ''' fit.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            Return Visible AndAlso
                   Enabled AndAlso
                   _gridRect.Contains(ptPx.X, ptPx.Y) AndAlso
                   HasScrollableRowViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext,
                                                        delta As Integer,
                                                        ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False

            Return CanScrollRowViewport(delta)
        End Function

        ''' <summary>
        ''' Scrolls one row per event regardless of the delta's size; a negative delta scrolls down.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollRowViewport(delta) Then Exit Sub

            If delta < 0 Then
                ScrollRows(1)
            ElseIf delta > 0 Then
                ScrollRows(-1)
            End If
        End Sub

        ''' <summary>
        ''' While editing, Enter commits and Escape cancels, and other keys fall through to
        ''' navigation. With no visible selection, navigation starts from the first row. Up and Down
        ''' clamp at the ends. Left and Right return False when there is nothing to collapse, expand
        ''' or move to, so the key can be handled elsewhere.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Enabled Then Return False

            If IsEditingRow Then
                Select Case keyCode
                    Case Keys.Enter
                        Return CommitEdit()

                    Case Keys.Escape
                        Return CancelEdit()
                End Select
            End If

            If RowCount = 0 Then Return False

            Dim visible = BuildVisibleRows()
            If visible.Count = 0 Then Return False

            Dim currentIndex = FindVisibleIndex(_selectedRowKey, visible)
            If currentIndex < 0 Then currentIndex = 0

            Select Case keyCode
                Case Keys.Enter
                    Return BeginEditSelectedLabel()

                Case Keys.F2
                    Return BeginEditSelectedLabel()

                Case Keys.Up
                    SelectVisibleIndex(Math.Max(0, currentIndex - 1), visible)
                    Return True

                Case Keys.Down
                    SelectVisibleIndex(Math.Min(visible.Count - 1, currentIndex + 1), visible)
                    Return True

                Case Keys.Home
                    SelectVisibleIndex(0, visible)
                    Return True

                Case Keys.End
                    SelectVisibleIndex(visible.Count - 1, visible)
                    Return True

                Case Keys.Left
                    If CollapseOrMoveToParent(visible(currentIndex).Row, DRAVOLIOTreeGridPolicy.ResolveRightToLeft()) Then Return True

                Case Keys.Right
                    If ExpandOrMoveToChild(visible(currentIndex).Row, DRAVOLIOTreeGridPolicy.ResolveRightToLeft()) Then Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(ArchitectureContract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(ArchitectureContract,
                                                                                        Visible,
                                                                                        Enabled,
                                                                                        False)
        End Function

        ''' <summary>
        ''' Collapses an expanded parent, otherwise moves to the parent row. In RTL the arrow's
        ''' meaning is mirrored, so the call goes to ExpandOrMoveToChild with isRtl False, which
        ''' stops the two methods from calling each other without end.
        ''' </summary>
        Private Function CollapseOrMoveToParent(row As TreeGridRowState, isRtl As Boolean) As Boolean
            If isRtl Then
                Return ExpandOrMoveToChild(row, False)
            End If

            If row.Children.Count > 0 AndAlso row.Expanded Then
                SetRowExpanded(row.Key, False)
                Return True
            End If

            If row.Parent IsNot Nothing Then
                SetSelection(row.Parent.Key, True)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Expands a collapsed parent, otherwise selects its first child in list order. Leaves
        ''' return False.
        ''' </summary>
        Private Function ExpandOrMoveToChild(row As TreeGridRowState, isRtl As Boolean) As Boolean
            If isRtl Then
                Return CollapseOrMoveToParent(row, False)
            End If

            If row.Children.Count = 0 Then Return False
            If row.Expanded = False Then
                SetRowExpanded(row.Key, True)
                Return True
            End If

            SetSelection(row.Children(0).Key, True)
            Return True
        End Function

        Private Sub SelectVisibleIndex(index As Integer, visible As List(Of VisibleTreeGridRow))
            If visible Is Nothing OrElse visible.Count = 0 Then Exit Sub
            ' A negative clamped index means there is no row to select.
            Dim normalizedIndex = DRAVOLIOTreeGridPolicy.ClampIndex(index, visible.Count)
            If normalizedIndex < 0 Then Exit Sub

            SetSelection(visible(normalizedIndex).Row.Key, True)
        End Sub

        ''' <summary>
        ''' The selection always names an existing row. NormalizeViewState scrolls it into view, and
        ''' the animation and SelectedRowChanged fire only when the key actually changed.
        ''' </summary>
        Private Sub SetSelection(rowKey As String, shouldRaiseEvent As Boolean)
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Exit Sub

            Dim previousKey = _selectedRowKey
            Dim selectionChanged = Not String.Equals(previousKey, row.Key, StringComparison.Ordinal)
            _selectedRowKey = row.Key
            NormalizeViewState()
            If selectionChanged Then StartSelectionMotion(previousKey, _selectedRowKey)
            InvalidateVisual()
            If selectionChanged Then
                If shouldRaiseEvent Then
                    RaiseSelectedRowChangedSafe()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Keeps the view consistent with the projection. With no visible rows, the selection and
        ''' scroll are cleared. A blank or hidden selection moves to the first visible row, and the
        ''' top index is then adjusted so the selected row is inside the window.
        ''' </summary>
        Private Sub NormalizeViewState()
            Dim visible = BuildVisibleRows()
            If visible.Count = 0 Then
                _selectedRowKey = String.Empty
                _topRowIndex = 0
                Exit Sub
            End If

            If _selectedRowKey.Length = 0 OrElse FindVisibleIndex(_selectedRowKey, visible) < 0 Then
                _selectedRowKey = visible(0).Row.Key
            End If

            _topRowIndex = EnsureVisibleRowIndex(FindVisibleIndex(_selectedRowKey, visible), _topRowIndex, visible.Count, _rowViewportCapacity)
        End Sub

        ''' <summary>
        ''' Returns the cached list while its revision matches _treeRevision. Callers get the shared
        ''' list, not a copy. A rebuild flattens every root and then refills the key-to-index map.
        ''' </summary>
        Private Function BuildVisibleRows() As List(Of VisibleTreeGridRow)
            If _visibleRowsCacheRevision = _treeRevision Then
                Return _visibleRowsCache
            End If

            _visibleRowsCache.Clear()
            _visibleRowIndexByKey.Clear()
            For Each root In _roots
                AppendVisibleRowIfAllowed(root, 0)
            Next

            For index = 0 To _visibleRowsCache.Count - 1
                Dim item = _visibleRowsCache(index)
                If item Is Nothing OrElse item.Row Is Nothing Then Continue For

                ' Assigning through the indexer means a key that appears twice keeps its last
                ' index.
                _visibleRowIndexByKey(item.Row.Key) = index
            Next

            _visibleRowsCacheRevision = _treeRevision
            Return _visibleRowsCache
        End Function

        ''' <summary>
        ''' Expands every collapsed ancestor up to the root and reports whether anything changed, so
        ''' callers invalidate the projection only when needed.
        ''' </summary>
        Private Function EnsureAncestorsExpanded(row As TreeGridRowState) As Boolean
            Dim changed As Boolean = False
            Dim parent = row.Parent
            While parent IsNot Nothing
                If parent.Expanded = False Then
                    parent.Expanded = True
                    changed = True
                End If
                parent = parent.Parent
            End While
            Return changed
        End Function

        Private Function FindColumn(columnKey As String) As TreeGridColumnState
            Dim target = (If(columnKey, String.Empty)).Trim()
            For Each column In _columns
                If String.Equals(column.Key, target, StringComparison.OrdinalIgnoreCase) Then Return column
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Trims the key and looks it up case-insensitively through the lookup's comparer; a blank
        ''' key returns Nothing.
        ''' </summary>
        Private Function FindRow(rowKey As String) As TreeGridRowState
            Dim target = (If(rowKey, String.Empty)).Trim()
            If target.Length = 0 Then Return Nothing

            Dim row As TreeGridRowState = Nothing
            If _rowLookup.TryGetValue(target, row) Then Return row

            Return Nothing
        End Function

        ''' <summary>
        ''' Stops the selection animation, since its row rects belong to the old projection, and
        ''' bumps the revision so BuildVisibleRows rebuilds. At Integer.MaxValue the revision wraps
        ''' to 0 and the cache revision is set to -1, so the two still differ.
        ''' </summary>
        Private Sub InvalidateTreeProjection(reason As String)
            StopSelectionMotion()
            If _treeRevision = Integer.MaxValue Then
                _treeRevision = 0
                _visibleRowsCacheRevision = -1
            Else
                _treeRevision += 1
            End If
            _visibleRowsCache.Clear()
            _visibleRowIndexByKey.Clear()
        End Sub

        ''' <summary>
        ''' Pre-order: each row's key is followed by the keys of its descendants.
        ''' </summary>
        Private Sub CollectRowKeys(rows As IEnumerable(Of TreeGridRowState), keys As List(Of String))
            For Each row In rows
                keys.Add(row.Key)
                CollectRowKeys(row.Children, keys)
            Next
        End Sub

        ''' <summary>
        ''' Returns the smallest change to the top index that keeps the selected index inside a
        ''' window of the given capacity. Example: 30 rows, capacity 10 and top 5: index 17 gives
        ''' top 8, index 3 gives top 3, and index 9 keeps 5. A negative selected index only clamps
        ''' the top to the range 0 to 20.
        ''' </summary>
        Private Shared Function EnsureVisibleRowIndex(selectedIndex As Integer,
                                                      currentTopIndex As Integer,
                                                      visibleRowCount As Integer,
                                                      visibleCapacity As Integer) As Integer
            If visibleRowCount <= 0 Then Return 0

            Dim capacity = Math.Max(1, visibleCapacity)
            Dim maxTopIndex = Math.Max(0, visibleRowCount - capacity)
            Dim topIndex = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))

            If selectedIndex < 0 Then Return topIndex
            If selectedIndex < topIndex Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= topIndex + capacity Then Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - capacity + 1))

            Return topIndex
        End Function

        Private Function HasScrollableRowViewport() As Boolean
            Return BuildVisibleRows().Count > Math.Max(1, _rowViewportCapacity)
        End Function

        ''' <summary>
        ''' Last top index that still fills the viewport. Example: 25 visible rows and capacity 9
        ''' give 16.
        ''' </summary>
        Private Function ResolveRowViewportMaxTop() As Integer
            Return Math.Max(0, BuildVisibleRows().Count - Math.Max(1, _rowViewportCapacity))
        End Function

        ''' <summary>
        ''' A negative delta scrolls down, so it needs room below the current top; a positive delta
        ''' needs a top above 0.
        ''' </summary>
        Private Function CanScrollRowViewport(delta As Integer) As Boolean
            If delta = 0 Then Return False

            Dim maxTop = ResolveRowViewportMaxTop()
            If maxTop <= 0 Then Return False

            If delta < 0 Then Return _topRowIndex < maxTop
            If delta > 0 Then Return _topRowIndex > 0

            Return False
        End Function

        ''' <summary>
        ''' Index in the current projection, or -1 for an unknown or hidden key. BuildVisibleRows
        ''' refreshes the map first, so the result matches the current revision.
        ''' </summary>
        Private Function FindVisibleIndex(rowKey As String, visible As List(Of VisibleTreeGridRow)) As Integer
            If visible Is Nothing Then Return -1

            BuildVisibleRows()

            Dim index As Integer = -1
            If _visibleRowIndexByKey.TryGetValue(If(rowKey, String.Empty), index) Then Return index

            Return -1
        End Function

        ''' <summary>
        ''' Returns the first row rect from the last render that contains the point, or Nothing
        ''' between rows or outside them.
        ''' </summary>
        Private Function HitTestRow(pt As SKPoint) As TreeGridRowHit
            For Each hit In _rowHits
                If hit.Rect.Contains(pt.X, pt.Y) Then Return hit
            Next

            Return Nothing
        End Function

        Private Sub ResetPointerState()
            If _hoverRowKey.Length = 0 AndAlso _pressedRowKey.Length = 0 Then Exit Sub

            _hoverRowKey = String.Empty
            _pressedRowKey = String.Empty
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Uses 38 percent of the width, at least 230 units, but never more than 64 percent.
        ''' Example at DPI 1: a width of 1000 gives 380; a width of 300 gives 230, capped to 192.
        ''' </summary>
        Private Shared Function GetLabelColumnRect(rect As SKRect, dpi As Single, isRtl As Boolean) As SKRect
            Dim labelWidth = Math.Max(230.0F * dpi, rect.Width * 0.38F)
            labelWidth = Math.Min(labelWidth, rect.Width * 0.64F)
            If isRtl Then Return New SKRect(rect.Right - labelWidth, rect.Top, rect.Right, rect.Bottom)

            Return New SKRect(rect.Left, rect.Top, rect.Left + labelWidth, rect.Bottom)
        End Function

        ''' <summary>
        ''' Splits the space beside the label column among the value columns by weight. The number
        ''' of columns shown is limited by the plan and by about 72 units per column, and
        ''' _leftColumnIndex is clamped here as a side effect. Weights below 0.25 count as 0.25.
        ''' Example: 600 units with weights 1 and 2 give widths of 200 and 400. In RTL the list is
        ''' reversed, so the first shown column stays next to the label.
        ''' </summary>
        Private Function GetVisibleValueColumnRects(rect As SKRect,
                                                    labelRect As SKRect,
                                                    dpi As Single,
                                                    isRtl As Boolean,
                                                    maxVisibleColumns As Integer) As List(Of SKRect)
            Dim result As New List(Of SKRect)()
            If _columns.Count = 0 Then Return result

            Dim valuesRect = If(isRtl,
                                New SKRect(rect.Left, rect.Top, labelRect.Left, rect.Bottom),
                                New SKRect(labelRect.Right, rect.Top, rect.Right, rect.Bottom))
            If valuesRect.Width <= 1.0F Then Return result

            Dim preferredWidth = Math.Max(72.0F * dpi, 1.0F)
            Dim capacity = Math.Max(1, CInt(Math.Floor(valuesRect.Width / preferredWidth)))
            Dim visibleCount = Math.Max(1, Math.Min(Math.Max(1, maxVisibleColumns), capacity))
            Dim maxTop = Math.Max(0, _columns.Count - visibleCount)
            _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, maxTop))

            Dim renderCount = Math.Min(visibleCount, _columns.Count - _leftColumnIndex)
            If renderCount <= 0 Then Return result

            Dim totalWeight As Single = 0.0F
            For i = 0 To renderCount - 1
                Dim index = _leftColumnIndex + i
                totalWeight += Math.Max(0.25F, _columns(index).WidthWeight)
            Next

            If totalWeight <= 0.0F Then Return result

            Dim cursor = valuesRect.Left
            For i = 0 To renderCount - 1
                Dim index = _leftColumnIndex + i
                Dim width = valuesRect.Width * Math.Max(0.25F, _columns(index).WidthWeight) / totalWeight
                Dim colRect As New SKRect(cursor, valuesRect.Top, cursor + width, valuesRect.Bottom)
                result.Add(PixelSnap.SnapRect(colRect, dpi))
                cursor += width
            Next

            If isRtl Then result.Reverse()
            Return result
        End Function

        Private Sub DrawVerticalDivider(canvas As SKCanvas,
                                        rect As SKRect,
                                        dpi As Single,
                                        accent As SKColor,
                                        isRtl As Boolean)
            ' Draws a line on the cell's leading edge, inset 5 units at top and bottom.
            Dim x = If(isRtl, rect.Right, rect.Left)
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.0F, dpi)
                paint.Color = accent.WithAlpha(34)
                canvas.DrawLine(x, rect.Top + 5.0F * dpi, x, rect.Bottom - 5.0F * dpi, paint)
            End Using
        End Sub

        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx,
                              rect.Top + insetPx,
                              rect.Right - insetPx,
                              rect.Bottom - insetPx)
        End Function

        Private Shared Function InsetHorizontal(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx,
                              rect.Top,
                              rect.Right - insetPx,
                              rect.Bottom)
        End Function

        ''' <summary>
        ''' Handler exceptions are swallowed at the input boundary, so a failing subscriber cannot
        ''' abort the mutation that raised the event; the two raisers below do the same.
        ''' </summary>
        Private Sub RaiseTreeGridChangedSafe()
            Try
                RaiseEvent TreeGridChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGrid.TreeGridChanged")
            End Try
        End Sub

        Private Sub RaiseSelectedRowChangedSafe()
            Try
                RaiseEvent SelectedRowChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGrid.SelectedRowChanged")
            End Try
        End Sub

        Private Sub RaiseRowExpandedChangedSafe()
            Try
                RaiseEvent RowExpandedChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGrid.RowExpandedChanged")
            End Try
        End Sub

        Friend Function CreateTreeGridReadinessManifest() As DRAVOLIOTreeGridReadinessManifest
            ' Returns the default manifest; none of this instance's state goes into it.
            Return DRAVOLIOTreeGridReadinessManifest.CreateDefault()
        End Function
    End Class
End Namespace
