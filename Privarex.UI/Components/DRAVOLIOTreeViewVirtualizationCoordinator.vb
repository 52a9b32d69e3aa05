' Adapts a shared linear virtualization coordinator to a tree whose index space is only the
' currently visible projection of nodes, not the whole node collection.
' PrepareVisibleProjectionPlan configures the linear coordinator, then evaluates an environment
' stamp. It invalidates measurements when anything that changes row layout differs from the last
' recorded baseline, and returns the plan for the current scroll offset and viewport height. Hit
' testing, total extent and scroll-to-index requests then delegate to the same linear coordinator,
' so they reflect the most recent prepare call.
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOTreeViewVirtualizationCoordinator

        Private ReadOnly _linear As New DRAVOLIOLinearVirtualizationConsumerCoordinator()

        ''' <summary>
        ''' Baseline of the inputs last used to invalidate measurements; -1 marks that no baseline
        ''' exists yet, and _hasBaseline records the same thing explicitly.
        ''' </summary>
        Private _lastProjectionRevision As Integer = -1
        Private _lastLayoutRevision As Integer = -1
        Private _lastVisibleNodeCount As Integer = -1
        Private _lastRowExtentPx As Single = -1.0F
        Private _hasBaseline As Boolean

        Friend ReadOnly Property LastPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _linear.LastPlan
            End Get
        End Property

        ''' <summary>
        ''' Prepares the virtualization plan for the current visible projection of the tree.
        ''' Unlike ListPopup, TreeView does not treat the linear index space as the full
        ''' node collection. It uses the current visible projection snapshot, so expanded/collapsed
        ''' states rebuild the visible extent through the projection revision.
        ''' </summary>
        Friend Function PrepareVisibleProjectionPlan(
            ctx As DRAVOLIOThemeContext,
            visibleNodeCount As Integer,
            rowExtentPx As Single,
            viewportRectPx As SKRect,
            visibleProjectionOffsetPx As Single,
            projectionRevision As Integer,
            layoutRevision As Integer) As DRAVOLIOVirtualizationRealizationPlan

            Dim safeVisibleNodeCount = Math.Max(0, visibleNodeCount)
            ' Row extent is forced to at least 1px, so a zero or negative extent cannot produce a
            ' zero-height index space.
            Dim safeRowExtentPx = Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))
            Dim safeProjectionRevision = Math.Max(0, projectionRevision)
            Dim safeLayoutRevision = Math.Max(0, layoutRevision)

            _linear.Configure(
                safeVisibleNodeCount,
                safeRowExtentPx,
                3,
                DRAVOLIOVirtualizationAxis.Vertical,
                DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection)

            ' The revisions and visible count are folded into one integer so the environment stamp
            ' changes whenever expansion, layout or row count changes.
            Dim stamp = DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                ctx,
                CombineRevisions(safeProjectionRevision, safeLayoutRevision, safeVisibleNodeCount),
                DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(viewportRectPx.Width, viewportRectPx.Height),
                viewportRectPx.Height)

            Dim decision = _linear.EvaluateEnvironment(stamp)

            If ShouldRefreshMeasurements(
                decision,
                safeProjectionRevision,
                safeLayoutRevision,
                safeVisibleNodeCount,
                safeRowExtentPx) Then

                ' The baseline is recorded only after an invalidation, so later calls with
                ' identical inputs reuse the existing measurements.
                _linear.InvalidateMeasurements(DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged)
                _lastProjectionRevision = safeProjectionRevision
                _lastLayoutRevision = safeLayoutRevision
                _lastVisibleNodeCount = safeVisibleNodeCount
                _lastRowExtentPx = safeRowExtentPx
                _hasBaseline = True
            End If

            ' Offset and viewport height are normalized and clamped to zero or more before the
            ' viewport update produces the plan.
            Return _linear.UpdateViewport(
                Math.Max(0.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(visibleProjectionOffsetPx)),
                Math.Max(0.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportRectPx.Height)))
        End Function

        Friend Function ResolveVisibleProjectionTotalExtentPx() As Single
            Return _linear.ResolveTotalExtent()
        End Function

        Friend Function ResolveVisibleHitIndex(
            ptPx As SKPoint,
            rowsViewportPx As SKRect,
            visibleProjectionOffsetPx As Single) As Integer

            ' Returns -1 for a viewport of 1px or less in either dimension, or for a point outside
            ' it, before asking the linear coordinator for an index.
            If rowsViewportPx.Width <= 1.0F OrElse rowsViewportPx.Height <= 1.0F Then Return -1
            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then Return -1
            Return _linear.ResolveIndexAtPointY(ptPx.Y, rowsViewportPx.Top, rowsViewportPx.Bottom, visibleProjectionOffsetPx)
        End Function

        Friend Function CreateScrollToVisibleIndexRequest(
            index As Integer,
            visibleProjectionOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest

            Return _linear.CreateScrollToIndexRequest(index, visibleProjectionOffsetPx, viewportExtentPx, alignment)
        End Function

        Private Function ShouldRefreshMeasurements(
            decision As DRAVOLIOVirtualizationInvalidationDecision,
            projectionRevision As Integer,
            layoutRevision As Integer,
            visibleNodeCount As Integer,
            rowExtentPx As Single) As Boolean

            ' Any single differing input forces a refresh; the row extent is compared with a
            ' 0.001px tolerance so float noise does not trigger invalidation.
            If Not _hasBaseline Then Return True
            If decision IsNot Nothing AndAlso decision.Invalidated Then Return True
            If _lastProjectionRevision <> projectionRevision Then Return True
            If _lastLayoutRevision <> layoutRevision Then Return True
            If _lastVisibleNodeCount <> visibleNodeCount Then Return True
            If Math.Abs(_lastRowExtentPx - rowExtentPx) >= 0.001F Then Return True
            Return False
        End Function

        Private Shared Function CombineRevisions(
            projectionRevision As Integer,
            layoutRevision As Integer,
            visibleNodeCount As Integer) As Integer

            ' Rolling hash masked to 31 bits after every step, so the result is never negative and
            ' always fits CInt; with all inputs 0 it goes 713, then 22103, then 685193.
            Return CInt(((((((23L * 31L) Xor Math.Max(0, projectionRevision)) And &H7FFFFFFFL) * 31L Xor
                         Math.Max(0, layoutRevision)) And &H7FFFFFFFL) * 31L Xor
                         Math.Max(0, visibleNodeCount)) And &H7FFFFFFFL)
        End Function
    End Class
End Namespace
