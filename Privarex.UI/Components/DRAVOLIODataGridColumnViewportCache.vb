' Caches per-column metrics (visibility, pixel width, logical left and right edges) and uses them
' for pinning decisions and viewport-culled layouts. The cache key is only the column count and
' DPI scale, plus a dirty flag. Each public method calls EnsureMetrics first, and it rebuilds the
' metrics when the key changes or the cache is dirty. Callers must call Invalidate when widths or
' visibility change but the count stays the same. ResolveLayout places pinned columns at fixed
' positions. It binary-searches the logical edges so that only scrollable columns inside the
' visible window plus overscan get rectangles.
Imports System.Collections.Generic
Imports Privarex.UI.Performance

Namespace Components

    ''' <summary>Cache column geometria e pinned column policy.</summary>
    Friend NotInheritable Class DRAVOLIODataGridColumnViewportCache
        ''' <summary>
        ''' Immutable snapshot of one column. The constructor clamps width and left edge to zero or
        ''' more and keeps the right edge at or after the left. Hidden columns get zero width and
        ''' share the running edge, so edges never decrease from one entry to the next; the binary
        ''' searches rely on this.
        ''' </summary>
        Private NotInheritable Class ColumnMetricEntry
            Friend Sub New(columnIndex As Integer, isVisible As Boolean, widthPx As Single, logicalLeftPx As Single, logicalRightPx As Single)
                _ColumnIndex = columnIndex
                _IsVisible = isVisible
                _WidthPx = Math.Max(0F, widthPx)
                _LogicalLeftPx = Math.Max(0F, logicalLeftPx)
                _LogicalRightPx = Math.Max(Me.LogicalLeftPx, logicalRightPx)
            End Sub

            Friend ReadOnly Property ColumnIndex As Integer
            Friend ReadOnly Property IsVisible As Boolean
            Friend ReadOnly Property WidthPx As Single
            Friend ReadOnly Property LogicalLeftPx As Single
            Friend ReadOnly Property LogicalRightPx As Single
        End Class

        ''' <summary>
        ''' One entry per column, hidden ones included, so entry index equals column index.
        ''' </summary>
        Private ReadOnly _entries As New List(Of ColumnMetricEntry)()
        ''' <summary>
        ''' The initial dirty flag and the -1 sentinels force the first EnsureMetrics call to
        ''' rebuild.
        ''' </summary>
        Private _isDirty As Boolean = True
        Private _cachedDpi As Single = -1F
        Private _cachedColumnCount As Integer = -1
        Private _totalWidthPx As Single

        ''' <summary>
        ''' Only marks the cache stale; the rebuild waits until the next method that calls
        ''' EnsureMetrics.
        ''' </summary>
        Friend Sub Invalidate()
            _isDirty = True
            DRAVOLIOPerformanceSystem.RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.DataGridColumnViewport)
        End Sub

        Friend Function ResolveTotalWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), dpi As Single) As Single
            EnsureMetrics(columns, dpi)
            Return _totalWidthPx
        End Function

        ''' <summary>
        ''' Only the first visible column can be pinned. The result is its index plus one, so any
        ''' hidden columns before it count as pinned too. Example: in an 800 px viewport the pin
        ''' limit is 336 px, so a 400 px first column is not pinned.
        ''' </summary>
        Friend Function ResolvePinnedLeadingColumnCount(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), totalContentWidthPx As Single, viewportWidthPx As Single, dpi As Single) As Integer
            EnsureMetrics(columns, dpi)
            ' With no columns there is nothing to pin, whatever the widths passed in.
            If _entries.Count = 0 Then Return 0

            ' Pins only when content overflows by more than half a pixel, the same tolerance as
            ' DRAVOLIODataGridHorizontalViewport.HasOverflow.
            If totalContentWidthPx <= viewportWidthPx + 0.5F Then Return 0

            Dim firstVisibleEntry As ColumnMetricEntry = Nothing
            For Each entry As ColumnMetricEntry In _entries
                If entry.IsVisible Then
                    firstVisibleEntry = entry
                    Exit For
                End If
            Next
            ' A zero-width first column is not worth pinning.
            If firstVisibleEntry Is Nothing OrElse firstVisibleEntry.WidthPx <= 0F Then Return 0

            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            ' The pinned column may take at most 42 percent of the viewport.
            Dim maxPinWidth As Single = viewportWidthPx * 0.42F
            If firstVisibleEntry.WidthPx > maxPinWidth Then Return 0

            ' Pinning is refused unless 160 DIP, converted by DataGridTokens.ToPx, remains for
            ' scrolling.
            Dim minScrollableWidth As Single = Privarex.UI.Values.DataGridTokens.ToPx(160F, dpiSafe)
            If viewportWidthPx - firstVisibleEntry.WidthPx < minScrollableWidth Then Return 0

            Return firstVisibleEntry.ColumnIndex + 1
        End Function

        ''' <summary>
        ''' Sums the cached widths of visible entries below the pin count.
        ''' </summary>
        Friend Function ResolvePinnedWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), pinnedLeadingColumnCount As Integer, dpi As Single) As Single
            EnsureMetrics(columns, dpi)
            Return ResolvePinnedWidthFromMetrics(pinnedLeadingColumnCount)
        End Function

        ''' <summary>
        ''' The lists are pre-filled with empty rectangles and -1 edges, so columns that are culled
        ''' or hidden keep those placeholders and callers must check for them.
        ''' </summary>
        Friend Function ResolveLayout(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), contentRectPx As SkiaSharp.SKRect, dpi As Single, horizontalOffsetPx As Single, pinnedLeadingColumnCount As Integer) As DRAVOLIODataGridColumnLayout
            EnsureMetrics(columns, dpi)
            Dim columnCount As Integer = If(columns Is Nothing, 0, columns.Count)
            Dim layoutRectsPx As New List(Of SkiaSharp.SKRect)(columnCount)
            Dim logicalLeftPx As New List(Of Single)(columnCount)
            Dim logicalRightPx As New List(Of Single)(columnCount)
            Dim visibleColumnIndexes As New List(Of Integer)()
            For i As Integer = 0 To columnCount - 1
                layoutRectsPx.Add(SkiaSharp.SKRect.Empty)
                logicalLeftPx.Add(-1F)
                logicalRightPx.Add(-1F)
            Next

            ' A degenerate content rectangle or no columns gives no pinning and an empty plan, but
            ' still reports the cached total width.
            If columnCount = 0 OrElse contentRectPx.Width <= 0F OrElse contentRectPx.Height <= 0F Then
                Return New DRAVOLIODataGridColumnLayout(layoutRectsPx, logicalLeftPx, logicalRightPx, _totalWidthPx, contentRectPx, 0, 0F, DRAVOLIODataGridColumnRealizationPlan.Empty)
            End If

            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            Dim safeHorizontalOffsetPx As Single = Math.Max(0F, horizontalOffsetPx)
            Dim safePinnedLeadingColumnCount As Integer = Math.Min(Math.Max(0, pinnedLeadingColumnCount), columnCount)
            Dim pinnedWidthPx As Single = ResolvePinnedWidthFromMetrics(safePinnedLeadingColumnCount)
            Dim scrollViewportWidthPx As Single = Math.Max(0F, contentRectPx.Width - pinnedWidthPx)
            ' Extra width realized on both sides of the visible scroll window, so columns exist
            ' just before they scroll into view.
            Dim overscanPx As Single = Math.Max(0F, Privarex.UI.Values.DataGridTokens.ToPx(96F, dpiSafe))
            Dim firstScrollableColumnIndex As Integer = -1
            Dim lastScrollableColumnIndex As Integer = -1

            ' Pinned columns ignore the offset; because their logical edges start at 0, content
            ' left plus logical left is their screen position.
            For Each metric As ColumnMetricEntry In _entries
                If Not metric.IsVisible OrElse metric.ColumnIndex >= safePinnedLeadingColumnCount Then Continue For
                visibleColumnIndexes.Add(metric.ColumnIndex)
                Dim visualLeftPx As Single = contentRectPx.Left + metric.LogicalLeftPx
                layoutRectsPx(metric.ColumnIndex) = New SkiaSharp.SKRect(visualLeftPx, contentRectPx.Top, visualLeftPx + metric.WidthPx, contentRectPx.Bottom)
                logicalLeftPx(metric.ColumnIndex) = metric.LogicalLeftPx
                logicalRightPx(metric.ColumnIndex) = metric.LogicalRightPx
            Next

            ' Example: pinned width 150, offset 300 and content width 800 give a 650 px scroll
            ' viewport and a logical window of 450..1100. With 96 px of overscan the search runs
            ' over 354..1196, and the left end never goes below the pinned width.
            If scrollViewportWidthPx > 0F Then
                Dim scrollableOriginPx As Single = pinnedWidthPx
                Dim startScroll As Single = pinnedWidthPx + safeHorizontalOffsetPx
                Dim endScroll As Single = pinnedWidthPx + safeHorizontalOffsetPx + scrollViewportWidthPx
                Dim scrollableVisibleLeft As Single = Math.Max(scrollableOriginPx, startScroll - overscanPx)
                Dim scrollableVisibleRight As Single = endScroll + overscanPx
                ' Finds the first entry whose right edge reaches the window's left end and the
                ' last entry whose left edge is within its right end.
                Dim firstMatch As Integer = FindFirstScrollableColumnIndex(scrollableVisibleLeft, safePinnedLeadingColumnCount)
                Dim lastMatch As Integer = FindLastScrollableColumnIndex(scrollableVisibleRight, safePinnedLeadingColumnCount)
                firstScrollableColumnIndex = firstMatch
                lastScrollableColumnIndex = lastMatch
                ' A -1 result or a reversed range means no scrollable column meets the window, so
                ' none are realized.
                If firstMatch >= 0 AndAlso lastMatch >= firstMatch Then
                    For itemIndex As Integer = firstMatch To Math.Min(lastMatch, _entries.Count - 1)
                        Dim metric As ColumnMetricEntry = _entries(itemIndex)
                        If Not metric.IsVisible OrElse metric.ColumnIndex < safePinnedLeadingColumnCount Then Continue For
                        visibleColumnIndexes.Add(metric.ColumnIndex)
                        Dim viewportLeftPx As Single = metric.LogicalLeftPx - pinnedWidthPx
                        ' The pinned width cancels out, leaving content left plus logical left
                        ' minus offset. Example: logical left 500, offset 300 and content left 10
                        ' give 210, which is 50 px past where the scroll area starts at 160.
                        Dim visualLeftPx As Single = contentRectPx.Left + pinnedWidthPx + viewportLeftPx - safeHorizontalOffsetPx
                        layoutRectsPx(metric.ColumnIndex) = New SkiaSharp.SKRect(visualLeftPx, contentRectPx.Top, visualLeftPx + metric.WidthPx, contentRectPx.Bottom)
                        logicalLeftPx(metric.ColumnIndex) = metric.LogicalLeftPx
                        logicalRightPx(metric.ColumnIndex) = metric.LogicalRightPx
                    Next
                End If

                ' Visible indexes hold the pinned columns first, then the scrollable ones in
                ' ascending order; the first and last indexes are entry indexes, which equal
                ' column indexes.
                Dim realizationPlan As New DRAVOLIODataGridColumnRealizationPlan(visibleColumnIndexes, firstScrollableColumnIndex, lastScrollableColumnIndex, overscanPx)
                Return New DRAVOLIODataGridColumnLayout(layoutRectsPx, logicalLeftPx, logicalRightPx, _totalWidthPx, contentRectPx, safePinnedLeadingColumnCount, pinnedWidthPx, realizationPlan)
            End If
            ' If the pinned block fills the content width, no scrollable column is realized and
            ' both indexes stay -1.
            Dim emptyRealizationPlan As New DRAVOLIODataGridColumnRealizationPlan(visibleColumnIndexes, firstScrollableColumnIndex, lastScrollableColumnIndex, overscanPx)
            Return New DRAVOLIODataGridColumnLayout(layoutRectsPx, logicalLeftPx, logicalRightPx, _totalWidthPx, contentRectPx, safePinnedLeadingColumnCount, pinnedWidthPx, emptyRealizationPlan)
        End Function

        Private Sub EnsureMetrics(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), dpi As Single)
            Dim dpiSafe As Single = ResolveSafeDpi(dpi)
            Dim columnCount As Integer = If(columns Is Nothing, 0, columns.Count)
            ' The DPI tolerance stops float noise from forcing a rebuild when the scale is
            ' unchanged.
            If Not _isDirty AndAlso _cachedColumnCount = columnCount AndAlso Math.Abs(_cachedDpi - dpiSafe) < 0.0001F Then
                DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.DataGridColumnViewport)
                Return
            End If

            DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.DataGridColumnViewport)
            _entries.Clear()
            _totalWidthPx = 0F
            _cachedDpi = dpiSafe
            _cachedColumnCount = columnCount

            If columns IsNot Nothing Then
                For i As Integer = 0 To columns.Count - 1
                    Dim column As DRAVOLIODataGridColumn = columns(i)
                    Dim isVisible = column IsNot Nothing AndAlso column.IsVisible

                    ' Width is max(MinWidthDip, WidthDip) times the DPI scale, the same formula as
                    ' DRAVOLIODataGridColumnLayoutEngine and DRAVOLIODataGridPinnedColumnPolicy. All three
                    ' must stay in step or pinned widths and offsets disagree.
                    Dim widthPx = If(isVisible, ResolveColumnWidthPx(column, dpiSafe), 0F)

                    ' A hidden column takes the running total as both edges and does not advance
                    ' it.
                    Dim logicalLeftPx As Single = _totalWidthPx
                    Dim logicalRightPx As Single = logicalLeftPx
                    If isVisible Then
                        logicalRightPx = logicalLeftPx + widthPx
                        _totalWidthPx = logicalRightPx
                    End If

                    _entries.Add(New ColumnMetricEntry(i, isVisible, widthPx, logicalLeftPx, logicalRightPx))
                Next
            End If
            ' The dirty flag is cleared only after a full rebuild, so an Invalidate made earlier
            ' still forces one.
            _isDirty = False
        End Sub

        Private Function ResolvePinnedWidthFromMetrics(pinnedLeadingColumnCount As Integer) As Single
            If pinnedLeadingColumnCount <= 0 OrElse _entries.Count = 0 Then Return 0F

            ' The count is clamped to the number of entries, so an oversized pin count sums every
            ' visible column.
            Dim upperExclusive As Integer = Math.Min(pinnedLeadingColumnCount, _entries.Count)
            Dim total As Single = 0F
            For i As Integer = 0 To upperExclusive - 1
                Dim metric As ColumnMetricEntry = _entries(i)
                If metric Is Nothing OrElse Not metric.IsVisible Then Continue For
                total += metric.WidthPx
            Next

            Return Math.Max(0F, total)
        End Function

        ''' <summary>
        ''' Binary search, starting at the pin count, for the first entry whose right edge reaches
        ''' the threshold; it works because right edges never decrease. The forward scan then skips
        ''' hidden entries, which share edges with their neighbours. Example: right edges 100, 250,
        ''' 250 (hidden) and 400 with a threshold of 260 give entry 3. If no entry reaches the
        ''' threshold, the scan starts at the first unpinned entry.
        ''' </summary>
        Private Function FindFirstScrollableColumnIndex(logicalRightThresholdPx As Single, pinnedLeadingColumnCount As Integer) As Integer
            Dim leftIndex As Integer = Math.Max(0, pinnedLeadingColumnCount)
            Dim rightIndex As Integer = _entries.Count - 1
            Dim candidateIndex As Integer = -1
            While leftIndex <= rightIndex
                Dim midpointIndex As Integer = leftIndex + (rightIndex - leftIndex) \ 2
                If _entries(midpointIndex).LogicalRightPx >= logicalRightThresholdPx Then
                    candidateIndex = midpointIndex
                    rightIndex = midpointIndex - 1
                Else
                    leftIndex = midpointIndex + 1
                End If
            End While

            If candidateIndex < 0 Then candidateIndex = Math.Max(0, pinnedLeadingColumnCount)
            For index As Integer = candidateIndex To _entries.Count - 1
                Dim metric As ColumnMetricEntry = _entries(index)
                If metric.IsVisible AndAlso metric.ColumnIndex >= pinnedLeadingColumnCount Then
                    Return index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Mirror of the first search: it finds the last entry whose left edge is within the
        ''' threshold, then scans back to a visible unpinned entry, never going below the pin count;
        ''' -1 means there is none.
        ''' </summary>
        Private Function FindLastScrollableColumnIndex(logicalLeftThresholdPx As Single, pinnedLeadingColumnCount As Integer) As Integer
            Dim leftIndex As Integer = Math.Max(0, pinnedLeadingColumnCount)
            Dim rightIndex As Integer = _entries.Count - 1
            Dim candidateIndex As Integer = -1
            While leftIndex <= rightIndex
                Dim midpointIndex As Integer = leftIndex + (rightIndex - leftIndex) \ 2
                If _entries(midpointIndex).LogicalLeftPx <= logicalLeftThresholdPx Then
                    candidateIndex = midpointIndex
                    leftIndex = midpointIndex + 1
                Else
                    rightIndex = midpointIndex - 1
                End If
            End While
            If candidateIndex < 0 Then
                Return -1
            End If

            Dim lowerBound As Integer = Math.Max(0, pinnedLeadingColumnCount)
            For index As Integer = Math.Min(candidateIndex, _entries.Count - 1) To lowerBound Step -1
                Dim metric As ColumnMetricEntry = _entries(index)
                If metric.IsVisible AndAlso metric.ColumnIndex >= pinnedLeadingColumnCount Then
                    Return index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' The same width formula as the layout engine and the pinned-column policy.
        ''' </summary>
        Private Shared Function ResolveColumnWidthPx(column As DRAVOLIODataGridColumn, dpi As Single) As Single
            If column Is Nothing Then Return 0F
            Return Math.Max(column.MinWidthDip, column.WidthDip) * ResolveSafeDpi(dpi)
        End Function

        Private Shared Function ResolveSafeDpi(dpi As Single) As Single
            If dpi <= 0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1F
            Return dpi
        End Function
    End Class

End Namespace
