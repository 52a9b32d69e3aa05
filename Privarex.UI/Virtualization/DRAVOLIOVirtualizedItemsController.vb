' Computes which items of one scrollable collection must exist for a viewport and assigns each a
' lease id from a recycle pool, keeping those ids stable while an index stays in range. Item
' positions come from a measurement cache that mixes recorded extents with the options' estimated
' extent. Binary searches over those positions find the first and last visible items, and the
' range is then widened by the overscan count. Update is the central call: it trims measurements,
' releases leases that fell out of range, acquires leases for new indexes, and stores the
' resulting plan, which the diagnostics snapshot and scroll requests later read.
Option Strict Off
Option Explicit On

Imports Privarex.UI.Performance

Namespace Virtualization
''' <summary>
''' Owns the reusable virtualization state for one collection container.
''' It keeps measured extents, visible ranges, and recycled item leases out of individual controls.
''' </summary>
Friend NotInheritable Class DRAVOLIOVirtualizedItemsController
    Private ReadOnly _options As DRAVOLIOVirtualizationOptions
    Private ReadOnly _measurements As DRAVOLIOVirtualizationMeasurementCache
    Private ReadOnly _recyclePool As DRAVOLIOVirtualizationRecyclePool
    ''' <summary>
    ''' Maps each item index realized by the last Update to its lease id; every key lies inside the
    ''' last plan's range, and an index keeps its id for as long as it stays in range.
    ''' </summary>
    Private ReadOnly _realizedLeaseByIndex As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Scratch lists reused by every Update and cleared rather than reallocated; their capacities
    ''' are reported by the allocation budget snapshot.
    ''' </summary>
    Private ReadOnly _staleIndexesScratch As List(Of Integer)
    Private ReadOnly _requestsScratch As List(Of DRAVOLIOVirtualizationItemRequest)
    Private _lastViewport As DRAVOLIOVirtualizationViewport
    Private _lastPlan As DRAVOLIOVirtualizationRealizationPlan
    Private _lastScrollRequest As DRAVOLIOVirtualizationScrollRequest
    ''' <summary>
    ''' Counts every Update call, including the early-exit path, together with the peak realized
    ''' count seen across those calls.
    ''' </summary>
    Private _planUpdateCount As Integer
    Private _planMaxRealizedCount As Integer
    ''' <summary>
    ''' Creates a virtualization controller for validated collection options.
    ''' </summary>
    Friend Sub New(options As DRAVOLIOVirtualizationOptions)
        ' Construction fails fast with ArgumentException unless the gate reports the options
        ' ready, so later code can use the options without checking them again.
        If Not DRAVOLIOVirtualizationGate.Evaluate(options).IsReady Then
            Throw New ArgumentException("DRAVOLIOVirtualizedItemsController requires valid virtualization options.", NameOf(options))
        End If

        _options = options
        _measurements = New DRAVOLIOVirtualizationMeasurementCache()
        _recyclePool = New DRAVOLIOVirtualizationRecyclePool()
        _realizedLeaseByIndex = New Dictionary(Of Integer, Integer)()
        _staleIndexesScratch = New List(Of Integer)()
        _requestsScratch = New List(Of DRAVOLIOVirtualizationItemRequest)()
        _lastViewport = New DRAVOLIOVirtualizationViewport(0.0#, 0.0#)
        ' An empty initial plan lets diagnostics report an empty range and zero realized items
        ' before the first Update.
        _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
            DRAVOLIOVirtualizationRange.Empty,
            Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
            0.0#,
            0,
            0,
            0)
        _lastScrollRequest = Nothing
        _planUpdateCount = 0
        _planMaxRealizedCount = 0
    End Sub

    ''' <summary>Gets the immutable virtualization setup.</summary>
    Friend ReadOnly Property Options As DRAVOLIOVirtualizationOptions
        Get
            Return _options
        End Get
    End Property

    ''' <summary>Gets the number of leases created by the recycle pool.</summary>
    Friend ReadOnly Property CreatedLeaseCount As Integer
        Get
            Return _recyclePool.CreatedLeaseCount
        End Get
    End Property

    ''' <summary>Gets the number of leases reused by the recycle pool.</summary>
    Friend ReadOnly Property ReusedLeaseCount As Integer
        Get
            Return _recyclePool.ReusedLeaseCount
        End Get
    End Property

    ''' <summary>Gets the latest observable snapshot.</summary>
    Friend ReadOnly Property DiagnosticsSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot
        Get
            Return CreateDiagnosticsSnapshot()
        End Get
    End Property

    ''' <summary>Records one measured item extent.</summary>
    Friend Sub RecordMeasuredExtent(index As Integer, extentPx As Single)
        ' Indexes outside 0 to ItemCount - 1 are silently ignored, so stale callbacks for removed
        ' items do not store extents.
        If index >= 0 AndAlso index < _options.ItemCount Then
            _measurements.SetMeasuredExtent(index, extentPx)
        End If
    End Sub

    ''' <summary>Clears measured item extents.</summary>
    Friend Sub InvalidateMeasurements(reason As DRAVOLIOVirtualizationInvalidationReason)
        _measurements.Clear(reason)
    End Sub

    ''' <summary>Resolves the item offset for an index.</summary>
    Friend Function ResolveOffsetForIndex(index As Integer) As Single
        Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ResolveOffsetForIndexDouble(index))
    End Function

    Friend Function ResolveOffsetForIndexDouble(index As Integer) As Double
        ' An empty collection or a negative index resolves to 0; an index past the end is clamped
        ' to the last item's offset rather than rejected.
        If _options.ItemCount <= 0 OrElse index < 0 Then Return 0.0#
        Dim clampedIndex As Integer = Math.Min(_options.ItemCount - 1, index)
        Return OffsetForIndexDouble(clampedIndex)
    End Function

    ''' <summary>Resolves the item extent for an index.</summary>
    Friend Function ResolveExtentForIndex(index As Integer) As Single
        Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ResolveExtentForIndexDouble(index))
    End Function

    Friend Function ResolveExtentForIndexDouble(index As Integer) As Double
        ' Unlike the offset lookup, an out-of-range index gives an extent of 0 instead of being
        ' clamped.
        If _options.ItemCount <= 0 OrElse index < 0 OrElse index >= _options.ItemCount Then Return 0.0#
        Return ExtentForIndexDouble(index)
    End Function

    ''' <summary>Resolves the item index containing a canvas offset.</summary>
    Friend Function ResolveIndexAtOffset(offsetPx As Single) As Integer
        Return ResolveIndexAtOffset(CDbl(offsetPx))
    End Function

    Friend Function ResolveIndexAtOffset(offsetPx As Double) As Integer
        ' -1 marks an empty collection; otherwise the offset is normalized and the first item
        ' whose end lies beyond it is returned, which is the last item for offsets at or past the
        ' total extent.
        If _options.ItemCount <= 0 Then Return -1
        Return FindFirstVisibleIndex(DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(offsetPx))
    End Function

    ''' <summary>Tries to read a measured item extent.</summary>
    Friend Function TryGetMeasuredExtent(index As Integer, ByRef extentPx As Single) As Boolean
        Return _measurements.TryGetMeasuredExtent(index, extentPx)
    End Function

    ''' <summary>Computes the current range and applies recycling.</summary>
    Friend Function Update(viewport As DRAVOLIOVirtualizationViewport) As DRAVOLIOVirtualizationRealizationPlan
        ' Trimming before any offset is resolved keeps extents recorded for indexes that no longer
        ' exist out of the position math when ItemCount has shrunk.
        _measurements.TrimToItemCount(_options.ItemCount, DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged)

        ' A missing or invalid viewport, or an empty collection, returns every lease to the pool
        ' and produces an empty plan that still reports the total extent and pool counters.
        If viewport Is Nothing OrElse Not viewport.IsValid OrElse _options.ItemCount = 0 Then
            ReleaseAllRealizedLeases()
            _lastViewport = If(viewport, New DRAVOLIOVirtualizationViewport(0.0#, 0.0#))
            _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
                DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                TotalExtentPxDouble(),
                _recyclePool.CreatedLeaseCount,
                _recyclePool.ReusedLeaseCount,
                0)
            RecordPerformancePlanFacts()
            RecordPlanBudgetFacts(_lastPlan)
            Return _lastPlan
        End If

        _lastViewport = viewport

        Dim range As DRAVOLIOVirtualizationRange = CalculateRange(viewport)
        ' Sentinels for an empty range: with first at Integer.MaxValue and last at
        ' Integer.MinValue, every realized index fails the range test below and is released.
        Dim firstIndex As Integer = If(range.IsEmpty, Integer.MaxValue, range.FirstIndex)
        Dim lastIndex As Integer = If(range.IsEmpty, Integer.MinValue, range.LastIndex)

        ' Stale indexes are collected first and removed in a second loop because a Dictionary
        ' cannot be modified while its Keys are being enumerated.
        _staleIndexesScratch.Clear()
        For Each realizedIndex As Integer In _realizedLeaseByIndex.Keys
            If realizedIndex < firstIndex OrElse realizedIndex > lastIndex Then _staleIndexesScratch.Add(realizedIndex)
        Next
        For Each staleIndex As Integer In _staleIndexesScratch
            _recyclePool.Release(_realizedLeaseByIndex(staleIndex))
            _realizedLeaseByIndex.Remove(staleIndex)
        Next
        _requestsScratch.Clear()
        Dim preservedCount As Integer = 0
        If Not range.IsEmpty Then
            Dim index As Integer = range.FirstIndex
            Dim lastRangeIndex As Integer = range.LastIndex
            ' Example: if the previous range was 0 to 9 and the new one is 3 to 12, indexes 0 to 2
            ' were just released, 3 to 9 keep their ids and are counted as preserved (7), and 10
            ' to 12 acquire ids from the pool.
            Do While index <= lastRangeIndex
                Dim offsetPx As Double = OffsetForIndexDouble(index)
                Dim extentPx As Double = ExtentForIndexDouble(index)

                Dim leaseId As Integer = 0
                Dim preservedLease As Boolean = _realizedLeaseByIndex.TryGetValue(index, leaseId)
                Dim reusedLease As Boolean = False

                If preservedLease Then
                    preservedCount += 1
                Else
                    ' Acquire reports through its ByRef argument whether the id came from a
                    ' released lease, and the new id is recorded so the next Update can preserve
                    ' it.
                    leaseId = _recyclePool.Acquire(reusedLease)
                    _realizedLeaseByIndex(index) = leaseId
                End If

                _requestsScratch.Add(New DRAVOLIOVirtualizationItemRequest(
                                     index,
                                     offsetPx,
                                     extentPx,
                                     leaseId,
                                     preservedLease,
                                     reusedLease))

                index += 1
            Loop
        End If
        ' The plan receives the scratch request list itself, together with the pool counters as
        ' they stand after this call's releases and acquisitions.
        _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
            range,
            _requestsScratch,
            TotalExtentPxDouble(),
            _recyclePool.CreatedLeaseCount,
            _recyclePool.ReusedLeaseCount,
            preservedCount)
        RecordPerformancePlanFacts()
        RecordPlanBudgetFacts(_lastPlan)
        Return _lastPlan
    End Function

    ''' <summary>Creates a scroll request for an item index.</summary>
    Friend Function CreateScrollToIndexRequest(
        index As Integer,
        viewport As DRAVOLIOVirtualizationViewport,
        Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest

        ' Undefined enum values, for example an integer cast, fall back to Nearest.
        Dim normalizedAlignment As DRAVOLIOVirtualizationAlignment = NormalizeAlignment(alignment)

        ' With no items, the request targets index 0 at offset 0 and reports a total extent of 0.
        If _options.ItemCount = 0 Then
            _lastScrollRequest = New DRAVOLIOVirtualizationScrollRequest(0, 0.0#, normalizedAlignment, 0.0#)
            Return _lastScrollRequest
        End If

        Dim clampedIndex As Integer = Math.Max(0, Math.Min(_options.ItemCount - 1, index))
        ' When no usable viewport is given, a viewport at offset 0 that is one estimated item
        ' extent tall is used for the alignment math.
        Dim activeViewport As DRAVOLIOVirtualizationViewport = If(viewport IsNot Nothing AndAlso viewport.IsValid,
                                                             viewport,
                                                             New DRAVOLIOVirtualizationViewport(0.0#, CDbl(_options.EstimatedItemExtentPx)))
        Dim itemOffsetPx As Double = OffsetForIndexDouble(clampedIndex)
        Dim itemExtentPx As Double = ExtentForIndexDouble(clampedIndex)
        Dim itemEndPx As Double = itemOffsetPx + itemExtentPx
        Dim targetOffsetPx As Double = activeViewport.OffsetPxDouble

        Select Case normalizedAlignment
            Case DRAVOLIOVirtualizationAlignment.Start
                targetOffsetPx = itemOffsetPx
            Case DRAVOLIOVirtualizationAlignment.Center
                ' Places the item's middle at the viewport's middle; for example, an item at 500
                ' px with extent 40 in a 200 px viewport gives 500 - 80 = 420.
                targetOffsetPx = itemOffsetPx - ((activeViewport.ExtentPxDouble - itemExtentPx) / 2.0#)
            Case DRAVOLIOVirtualizationAlignment.End
                targetOffsetPx = itemEndPx - activeViewport.ExtentPxDouble
            ' Nearest scrolls only as far as needed: with the viewport at 100 px, extent 200 and
            ' end 300, an item spanning 280 to 320 gives 320 - 200 = 120, and an item already
            ' fully visible leaves the offset unchanged.
            Case Else
                If itemOffsetPx < activeViewport.OffsetPxDouble Then
                    targetOffsetPx = itemOffsetPx
                ElseIf itemEndPx > activeViewport.EndPxDouble Then
                    targetOffsetPx = itemEndPx - activeViewport.ExtentPxDouble
                End If
        End Select

        ' The target is clamped to 0 through total extent minus viewport extent, so Center or End
        ' near either edge of the content cannot scroll past it.
        Dim maxOffsetPx As Double = Math.Max(0.0#, TotalExtentPxDouble() - activeViewport.ExtentPxDouble)
        targetOffsetPx = Math.Max(0.0#, Math.Min(maxOffsetPx, targetOffsetPx))
        _lastScrollRequest = New DRAVOLIOVirtualizationScrollRequest(
            clampedIndex,
            targetOffsetPx,
            normalizedAlignment,
            TotalExtentPxDouble())
        Return _lastScrollRequest
    End Function

    ''' <summary>Returns the total estimated item extent.</summary>
    Friend Function TotalExtentPx() As Single
        Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(TotalExtentPxDouble())
    End Function

    Friend Function TotalExtentPxDouble() As Double
        ' The measurement cache combines recorded extents with the estimate for unmeasured items,
        ' so the total changes as measurements are recorded or cleared.
        Return _measurements.ResolveTotalExtentDouble(_options.ItemCount, _options.EstimatedItemExtentPx)
    End Function

    ''' <summary>
    ''' Scratch capacities show the largest growth of the reused lists, since List.Clear does not
    ''' reduce capacity.
    ''' </summary>
    Friend Function CreatePlanAllocationBudgetSnapshot() As DRAVOLIOVirtualizationPlanAllocationBudgetSnapshot
        Return New DRAVOLIOVirtualizationPlanAllocationBudgetSnapshot(
            _planUpdateCount,
            _planMaxRealizedCount,
            _recyclePool.CreatedLeaseCount,
            _recyclePool.ReusedLeaseCount,
            _staleIndexesScratch.Capacity,
            _requestsScratch.Capacity)
    End Function

    ''' <summary>
    ''' Built anew on every read of DiagnosticsSnapshot; missing viewport or scroll state is
    ''' reported as zeros or empty nullable values.
    ''' </summary>
    Private Function CreateDiagnosticsSnapshot() As DRAVOLIOVirtualizationDiagnosticsSnapshot
        Dim viewportOffsetPx As Single = 0.0F
        Dim viewportExtentPx As Single = 0.0F

        If _lastViewport IsNot Nothing Then
            viewportOffsetPx = _lastViewport.OffsetPx
            viewportExtentPx = _lastViewport.ExtentPx
        End If

        Dim lastScrollIndex As Nullable(Of Integer) = Nothing
        Dim lastScrollTargetOffsetPx As Nullable(Of Single) = Nothing
        Dim lastScrollAlignment As Nullable(Of DRAVOLIOVirtualizationAlignment) = Nothing

        If _lastScrollRequest IsNot Nothing Then
            lastScrollIndex = _lastScrollRequest.Index
            lastScrollTargetOffsetPx = _lastScrollRequest.TargetOffsetPx
            lastScrollAlignment = _lastScrollRequest.Alignment
        End If

        Return New DRAVOLIOVirtualizationDiagnosticsSnapshot(
            _options.ItemCount,
            _options.EstimatedItemExtentPx,
            _options.OverscanItemCount,
            _options.Axis,
            _options.ExtentStrategy,
            If(_lastPlan IsNot Nothing, _lastPlan.Range, DRAVOLIOVirtualizationRange.Empty),
            If(_lastPlan IsNot Nothing, _lastPlan.RealizedCount, 0),
            TotalExtentPx(),
            viewportOffsetPx,
            viewportExtentPx,
            _measurements.Count,
            _measurements.Revision,
            _recyclePool.CreatedLeaseCount,
            _recyclePool.ReusedLeaseCount,
            _recyclePool.AvailableLeaseCount,
            lastScrollIndex,
            lastScrollTargetOffsetPx,
            lastScrollAlignment,
            _measurements.LastInvalidationReason)
    End Function

    Private Sub RecordPerformancePlanFacts()
        DRAVOLIOPerformanceSystem.RecordVirtualizationSnapshot(
            _options.ItemCount,
            If(_lastPlan IsNot Nothing, _lastPlan.RealizedCount, 0),
            _measurements.Count,
            _measurements.Revision,
            _recyclePool.CreatedLeaseCount,
            _recyclePool.ReusedLeaseCount)
    End Sub

    ''' <summary>
    ''' Called after every Update, including the early-exit path, so the update count matches the
    ''' number of Update calls.
    ''' </summary>
    Private Sub RecordPlanBudgetFacts(plan As DRAVOLIOVirtualizationRealizationPlan)
        _planUpdateCount += 1
        _planMaxRealizedCount = Math.Max(_planMaxRealizedCount, If(plan IsNot Nothing, plan.RealizedCount, 0))
    End Sub

    Private Shared Function NormalizeAlignment(alignment As DRAVOLIOVirtualizationAlignment) As DRAVOLIOVirtualizationAlignment
        If [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAlignment), alignment) Then Return alignment
        Return DRAVOLIOVirtualizationAlignment.Nearest
    End Function

    ''' <summary>
    ''' Example, assuming every item resolves to 20 px at index times 20: for 100 items, a viewport
    ''' from 50 to 150 and overscan 2, the first visible item is 2 (ends at 60), the last is 7 (ends
    ''' at 160), and overscan widens the range to 0 through 9.
    ''' </summary>
    Private Function CalculateRange(viewport As DRAVOLIOVirtualizationViewport) As DRAVOLIOVirtualizationRange
        Dim firstIndex As Integer = FindFirstVisibleIndex(viewport.OffsetPxDouble)
        Dim lastIndex As Integer = FindLastVisibleIndex(viewport.EndPxDouble, firstIndex)

        firstIndex = Math.Max(0, firstIndex - _options.OverscanItemCount)
        lastIndex = Math.Min(_options.ItemCount - 1, lastIndex + _options.OverscanItemCount)

        If firstIndex > lastIndex Then Return DRAVOLIOVirtualizationRange.Empty
        Return New DRAVOLIOVirtualizationRange(firstIndex, lastIndex)
    End Function

    ''' <summary>
    ''' Finds the lowest index whose end lies strictly beyond the offset, which requires item ends
    ''' to grow with the index; if no item qualifies, the last index is returned.
    ''' </summary>
    Private Function FindFirstVisibleIndex(offsetPx As Double) As Integer
        If _options.ItemCount <= 0 Then Return 0

        Dim normalizedOffset As Double = Math.Max(0.0#, Math.Min(TotalExtentPxDouble(), offsetPx))
        Dim low As Integer = 0
        Dim high As Integer = _options.ItemCount - 1
        Dim result As Integer = high

        Do While low <= high
            Dim middle As Integer = low + ((high - low) \ 2)
            Dim itemEnd As Double = OffsetForIndexDouble(middle) + ExtentForIndexDouble(middle)

            ' Strict comparison: an item ending exactly at the offset is already scrolled off, so
            ' the search moves to the next item.
            If itemEnd > normalizedOffset Then
                result = middle
                high = middle - 1
            Else
                low = middle + 1
            End If
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Finds the lowest index whose end reaches the viewport end, starting at the first visible
    ''' index to shorten the search; if none reaches it, the last index is returned.
    ''' </summary>
    Private Function FindLastVisibleIndex(endPx As Double, firstIndex As Integer) As Integer
        If _options.ItemCount <= 0 Then Return 0

        Dim normalizedEnd As Double = Math.Max(0.0#, Math.Min(TotalExtentPxDouble(), endPx))
        Dim low As Integer = Math.Max(0, Math.Min(_options.ItemCount - 1, firstIndex))
        Dim high As Integer = _options.ItemCount - 1
        Dim result As Integer = high

        Do While low <= high
            Dim middle As Integer = low + ((high - low) \ 2)
            Dim itemEnd As Double = OffsetForIndexDouble(middle) + ExtentForIndexDouble(middle)

            ' Non-strict comparison, so an item ending exactly at the viewport end closes the
            ' range instead of pulling in its neighbour.
            If itemEnd >= normalizedEnd Then
                result = middle
                high = middle - 1
            Else
                low = middle + 1
            End If
        Loop

        Return result
    End Function

    Private Function OffsetForIndexDouble(index As Integer) As Double
        Return _measurements.ResolveOffsetDouble(index, _options.ItemCount, _options.EstimatedItemExtentPx)
    End Function

    Private Function ExtentForIndexDouble(index As Integer) As Double
        Return _measurements.ResolveExtentDouble(index, _options.EstimatedItemExtentPx)
    End Function

    ''' <summary>
    ''' Copies the lease ids to an array, returns each one to the pool, then empties the map so that
    ''' no index keeps a lease.
    ''' </summary>
    Private Sub ReleaseAllRealizedLeases()
        For Each leaseId As Integer In _realizedLeaseByIndex.Values.ToArray()
            _recyclePool.Release(leaseId)
        Next

        _realizedLeaseByIndex.Clear()
    End Sub
End Class
End Namespace
