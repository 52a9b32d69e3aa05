' Proves that each active or composed virtualization consumer can expose an accessible virtual
' range over a large logical list without realizing the whole list. EvaluateCurrentConsumers takes
' the consumer catalog and a behavior report and builds a range binding for each consumer. Each
' binding that is structurally valid and already behavior-proved goes into a linear, tile-grid or
' composed proof. The linear and tile proofs drive a real coordinator through three steps: an
' initial viewport, a scroll-to-target request and a target viewport. Shared assertion helpers
' check each step and append findings to one list, and consumers whose proof passes are collected
' once each into the returned report.
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationAccessibleRangeGate
        ''' <summary>
        ''' Each code below tags the findings of one check group, so a reader of the report can tell
        ''' a missing behavior proof from a structural, metadata, scroll-bridge, snapshot or
        ''' composed-child failure.
        ''' </summary>
        Friend Const MissingBehaviorProofCode As String = "DRAVOLIOVirtualizationAccessibleRange.MissingBehaviorProof"
        Friend Const StructuralContractCode As String = "DRAVOLIOVirtualizationAccessibleRange.StructuralContract"
        Friend Const LogicalMetadataCode As String = "DRAVOLIOVirtualizationAccessibleRange.LogicalMetadata"
        Friend Const OffscreenBridgeCode As String = "DRAVOLIOVirtualizationAccessibleRange.OffscreenScrollBridge"
        Friend Const BoundedSnapshotCode As String = "DRAVOLIOVirtualizationAccessibleRange.BoundedSnapshot"
        Friend Const ComposedRangeCode As String = "DRAVOLIOVirtualizationAccessibleRange.ComposedRange"

        ''' <summary>
        ''' 100000 logical items is far above either realization budget (16 linear items or 11 tile
        ''' rows), so realizing everything can never pass the bounded-snapshot check.
        ''' </summary>
        Private Const RequiredLogicalItemCount As Integer = 100000
        Private Const LinearEstimatedExtentPx As Single = 32.0F
        ''' <summary>
        ''' Ten estimated items tall: 32 × 10 = 320 px.
        ''' </summary>
        Private Const LinearViewportExtentPx As Single = LinearEstimatedExtentPx * 10.0F
        Private Const LinearOverscanItemCount As Integer = 2
        Private Const TileViewportWidthPx As Single = 500.0F
        ''' <summary>
        ''' 480 px holds exactly 5 rows of 96 px.
        ''' </summary>
        Private Const TileViewportHeightPx As Single = 480.0F
        Private Const TileRowExtentPx As Single = 96.0F
        ''' <summary>
        ''' With 5 columns, target index 100000 - 5 = 99995 is the first item of row 99995 \ 5 =
        ''' 19999.
        ''' </summary>
        Private Const TileColumnCount As Integer = 5
        Private Const TileOverscanRowCount As Integer = 2

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A caller may pass a behavior report it has already evaluated; with Nothing, a fresh one
        ''' is run here. Every created binding goes into the report, including invalid and unproved
        ''' ones, but only consumers whose range proof passes are listed as proved.
        ''' </summary>
        Friend Shared Function EvaluateCurrentConsumers(Optional consumerBehaviorReport As DRAVOLIOVirtualizationConsumerBehaviorReport = Nothing) As DRAVOLIOVirtualizationAccessibleRangeReport
            Dim bindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding) = DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers()
            Dim behaviorReport As DRAVOLIOVirtualizationConsumerBehaviorReport = If(consumerBehaviorReport, DRAVOLIOVirtualizationConsumerBehaviorGate.EvaluateCurrentConsumers())
            Dim accessibleBindings As New List(Of DRAVOLIOVirtualizationAccessibleRangeBinding)()
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            Dim provedConsumerIds As New List(Of String)()

            For Each binding As DRAVOLIOVirtualizationConsumerBinding In bindings
                ' Null entries and consumers that are neither active nor composed
                ' shared-controller consumers get no binding and no finding.
                If binding Is Nothing OrElse Not binding.IsActiveOrComposedSharedControllerConsumer Then
                    Continue For
                End If

                Dim accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding = CreateAccessibleRangeBinding(binding)
                accessibleBindings.Add(accessibleBinding)
                ' A structural failure stops this consumer before the behavior and range checks,
                ' so it gets exactly this one finding.
                If Not accessibleBinding.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        StructuralContractCode,
                        binding.Id & " accessibility virtual-range binding is structurally invalid.",
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                    Continue For
                End If

                ' The range proof depends on the behavior gate. A consumer missing from its proved
                ' ids is rejected without running any coordinator.
                If behaviorReport Is Nothing OrElse Not behaviorReport.ProvedConsumerIds.Contains(binding.Id) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingBehaviorProofCode,
                        binding.Id & " accessibility virtual-range proof requires completed virtualization consumer behavior proof first.",
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                    Continue For
                End If

                Dim reportsAccessibleRange As Boolean
                ' Composed takes precedence over tile grid. Anything else runs the linear proof
                ' with the consumer's own extent strategy.
                If accessibleBinding.IsComposed Then
                    reportsAccessibleRange = RunComposedAccessibleRangeProof(accessibleBinding, behaviorReport, findings)
                ElseIf accessibleBinding.IsTileGrid Then
                    reportsAccessibleRange = RunTileGridAccessibleRangeProof(accessibleBinding, findings)
                Else
                    reportsAccessibleRange = RunLinearAccessibleRangeProof(accessibleBinding, binding.ExtentStrategy, findings)
                End If

                ' The Contains check keeps the proved list free of duplicates when the catalog
                ' lists the same id more than once.
                If reportsAccessibleRange AndAlso Not provedConsumerIds.Contains(binding.Id) Then
                    provedConsumerIds.Add(binding.Id)
                End If
            Next

            Return New DRAVOLIOVirtualizationAccessibleRangeReport(accessibleBindings, findings, provedConsumerIds)
        End Function

        ''' <summary>
        ''' The expected range contract comes from this gate's fixed constants, not from the
        ''' consumer's own measurements. Only the id, display name, extent strategy and
        ''' composed-through ids are taken from the consumer.
        ''' </summary>
        Private Shared Function CreateAccessibleRangeBinding(binding As DRAVOLIOVirtualizationConsumerBinding) As DRAVOLIOVirtualizationAccessibleRangeBinding
            If binding Is Nothing Then
                ' A null binding gets a placeholder: empty id and name, zero counts and extent,
                ' column count 1 and no composed ids.
                Return New DRAVOLIOVirtualizationAccessibleRangeBinding(String.Empty, String.Empty, 0, 0, 0.0F, 0, False, False, False, False, 1, False, Nothing)
            End If

            ' Composed consumers get the linear shape (target 99999, 320 px viewport, budget 16)
            ' and carry their composed-through ids for the child check.
            If binding.IsComposedSharedControllerConsumer Then
                Return New DRAVOLIOVirtualizationAccessibleRangeBinding(
                    binding.Id,
                    binding.DisplayName,
                    RequiredLogicalItemCount,
                    RequiredLogicalItemCount - 1,
                    LinearViewportExtentPx,
                    ResolveLinearRealizationBudget(),
                    True,
                    True,
                    True,
                    False,
                    1,
                    True,
                    binding.ComposedThroughConsumerIds)
            End If

            ' Only TileGridMeasuredCells selects the tile shape: 480 px viewport, 11-row budget,
            ' target 99995 and 5 columns. Every other strategy gets the linear shape: 320 px
            ' viewport, 16 items, target 99999 and 1 column.
            Dim isTileGrid As Boolean = binding.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells
            Dim viewportExtentPx As Single = If(isTileGrid, TileViewportHeightPx, LinearViewportExtentPx)
            Dim maxRealizedRequestCount As Integer = If(isTileGrid, ResolveTileRowRealizationBudget(), ResolveLinearRealizationBudget())
            Dim offscreenTargetIndex As Integer = If(isTileGrid, RequiredLogicalItemCount - 5, RequiredLogicalItemCount - 1)

            Return New DRAVOLIOVirtualizationAccessibleRangeBinding(
                binding.Id,
                binding.DisplayName,
                RequiredLogicalItemCount,
                offscreenTargetIndex,
                viewportExtentPx,
                maxRealizedRequestCount,
                True,
                True,
                True,
                isTileGrid,
                If(isTileGrid, TileColumnCount, 1),
                False,
                Nothing)
        End Function

        Private Shared Function RunLinearAccessibleRangeProof(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            extentStrategy As DRAVOLIOVirtualizationExtentStrategy,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            ' Each step is written as Assert(...) AndAlso flag, so the assertion always runs and
            ' records its finding. Reversing the operands would let AndAlso skip every later
            ' assertion once one had failed.
            Dim accessibleRangeProvesBehavior As Boolean = True
            Dim coordinator As New DRAVOLIOLinearVirtualizationConsumerCoordinator()
            coordinator.Configure(
                accessibleBinding.LogicalItemCount,
                LinearEstimatedExtentPx,
                LinearOverscanItemCount,
                DRAVOLIOVirtualizationAxis.Vertical,
                extentStrategy)

            ' At offset 0 the 320 px viewport spans about items 0–9 plus overscan, and it must
            ' yield a bounded, non-empty snapshot.
            Dim initialPlan As DRAVOLIOVirtualizationRealizationPlan = coordinator.UpdateViewport(0.0F, accessibleBinding.ViewportExtentPx)
            accessibleRangeProvesBehavior = AssertBoundedSnapshot(accessibleBinding, "linear-initial", initialPlan, findings) AndAlso accessibleRangeProvesBehavior

            ' If the target were already realized at offset 0, the scroll bridge would prove
            ' nothing, so that counts as a failure. A null plan or range is left to the
            ' bounded-snapshot finding above.
            If initialPlan IsNot Nothing AndAlso initialPlan.Range IsNot Nothing AndAlso initialPlan.Range.Contains(accessibleBinding.OffscreenTargetIndex) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    OffscreenBridgeCode,
                    accessibleBinding.ConsumerId & " accessibility proof expected the target item to start outside the first realized range.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                accessibleRangeProvesBehavior = False
            End If

            ' Start alignment asks for an offset that puts item 99999 at the viewport's top edge,
            ' and the request must echo index 99999 with a positive offset.
            Dim scrollRequest As DRAVOLIOVirtualizationScrollRequest = coordinator.CreateScrollToIndexRequest(
                accessibleBinding.OffscreenTargetIndex,
                0.0F,
                accessibleBinding.ViewportExtentPx,
                DRAVOLIOVirtualizationAlignment.Start)
            accessibleRangeProvesBehavior = AssertScrollBridge(accessibleBinding, scrollRequest, accessibleBinding.OffscreenTargetIndex, findings) AndAlso accessibleRangeProvesBehavior

            ' If the request fails, the offset falls back to 0. The target checks below then fail
            ' and add their own findings instead of throwing.
            Dim targetOffsetPx As Single = If(scrollRequest Is Nothing, 0.0F, scrollRequest.TargetOffsetPx)
            Dim targetPlan As DRAVOLIOVirtualizationRealizationPlan = coordinator.UpdateViewport(targetOffsetPx, accessibleBinding.ViewportExtentPx)
            accessibleRangeProvesBehavior = AssertBoundedSnapshot(accessibleBinding, "linear-target", targetPlan, findings) AndAlso accessibleRangeProvesBehavior
            accessibleRangeProvesBehavior = AssertRangeContainsLogicalTarget(accessibleBinding, targetPlan, accessibleBinding.OffscreenTargetIndex, findings) AndAlso accessibleRangeProvesBehavior
            ' For a linear consumer the count passed here is the logical count itself, so this
            ' checks that 99999 lies within 0 to 99999.
            accessibleRangeProvesBehavior = AssertLogicalPositionMetadata(accessibleBinding, accessibleBinding.OffscreenTargetIndex, accessibleBinding.LogicalItemCount, findings) AndAlso accessibleRangeProvesBehavior

            ' Hit-tests a point 8 px into the viewport at the scrolled offset. The resolved
            ' logical index must be non-negative and inside the target plan's range, which ties
            ' pointer position to the realized items.
            Dim resolvedIndex As Integer = coordinator.ResolveIndexAtPointY(8.0F, 0.0F, accessibleBinding.ViewportExtentPx, targetOffsetPx)
            If resolvedIndex < 0 OrElse targetPlan Is Nothing OrElse targetPlan.Range Is Nothing OrElse Not targetPlan.Range.Contains(resolvedIndex) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    LogicalMetadataCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected point-to-logical-index metadata inside the target realized range.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                accessibleRangeProvesBehavior = False
            End If

            Return accessibleRangeProvesBehavior
        End Function

        ''' <summary>
        ''' Tile ranges and scroll requests are in rows, so item 99995 maps to row 19999 and the
        ''' range checks use that row. Position metadata is checked both per item and per row.
        ''' </summary>
        Private Shared Function RunTileGridAccessibleRangeProof(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            Dim accessibleRangeProvesBehavior As Boolean = True
            Dim coordinator As New DRAVOLIOTileGridVirtualizationConsumerCoordinator()
            Dim viewportBounds As New SKRect(0.0F, 0.0F, TileViewportWidthPx, TileViewportHeightPx)
            Dim themeContext As DRAVOLIOThemeContext = CreateThemeContext()
            Dim targetRowIndex As Integer = accessibleBinding.OffscreenTargetIndex \ accessibleBinding.ColumnCount
            Dim targetRowCount As Integer = DRAVOLIOTileGridVirtualizationConsumerCoordinator.ResolveRowCount(
                accessibleBinding.LogicalItemCount,
                accessibleBinding.ColumnCount)

            ' Both plans use the same coordinator, theme context and viewport bounds; only the
            ' scroll offset changes, from 0 to the request's offset.
            Dim initialPlan As DRAVOLIOVirtualizationRealizationPlan = coordinator.PrepareGridPlan(
                themeContext,
                accessibleBinding.LogicalItemCount,
                accessibleBinding.ColumnCount,
                TileRowExtentPx,
                viewportBounds,
                0.0F,
                1,
                1)
            accessibleRangeProvesBehavior = AssertBoundedSnapshot(accessibleBinding, "tile-initial", initialPlan, findings) AndAlso accessibleRangeProvesBehavior

            ' The initial grid range is compared with the row index, not the item index.
            If initialPlan IsNot Nothing AndAlso initialPlan.Range IsNot Nothing AndAlso initialPlan.Range.Contains(targetRowIndex) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    OffscreenBridgeCode,
                    accessibleBinding.ConsumerId & " accessibility proof expected the target tile row to start outside the first realized range.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                accessibleRangeProvesBehavior = False
            End If

            ' The request is built from the item index and the column count, but
            ' AssertScrollBridge expects its Index to be the row index.
            Dim scrollRequest As DRAVOLIOVirtualizationScrollRequest = coordinator.CreateScrollToItemRequest(
                accessibleBinding.OffscreenTargetIndex,
                accessibleBinding.ColumnCount,
                0.0F,
                accessibleBinding.ViewportExtentPx,
                DRAVOLIOVirtualizationAlignment.Start)
            accessibleRangeProvesBehavior = AssertScrollBridge(accessibleBinding, scrollRequest, targetRowIndex, findings) AndAlso accessibleRangeProvesBehavior

            Dim targetOffsetPx As Single = If(scrollRequest Is Nothing, 0.0F, scrollRequest.TargetOffsetPx)
            Dim targetPlan As DRAVOLIOVirtualizationRealizationPlan = coordinator.PrepareGridPlan(
                themeContext,
                accessibleBinding.LogicalItemCount,
                accessibleBinding.ColumnCount,
                TileRowExtentPx,
                viewportBounds,
                targetOffsetPx,
                1,
                1)
            accessibleRangeProvesBehavior = AssertBoundedSnapshot(accessibleBinding, "tile-target", targetPlan, findings) AndAlso accessibleRangeProvesBehavior
            accessibleRangeProvesBehavior = AssertRangeContainsLogicalTarget(accessibleBinding, targetPlan, targetRowIndex, findings) AndAlso accessibleRangeProvesBehavior
            ' The item position is checked against 100000 items and the row position against the
            ' resolved row count. The row call passes the count check only because this binding is
            ' a tile grid.
            accessibleRangeProvesBehavior = AssertLogicalPositionMetadata(accessibleBinding, accessibleBinding.OffscreenTargetIndex, accessibleBinding.LogicalItemCount, findings) AndAlso accessibleRangeProvesBehavior
            accessibleRangeProvesBehavior = AssertLogicalPositionMetadata(accessibleBinding, targetRowIndex, targetRowCount, findings) AndAlso accessibleRangeProvesBehavior

            Return accessibleRangeProvesBehavior
        End Function

        ''' <summary>
        ''' No coordinator runs here. The proof rests on every child consumer being behavior-proved
        ''' and on the binding's own flags.
        ''' </summary>
        Private Shared Function RunComposedAccessibleRangeProof(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            behavior As DRAVOLIOVirtualizationConsumerBehaviorReport,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            ' The first unproved child stops the proof with one finding naming that child, and
            ' later children are not checked. An empty child list goes straight to the flag check.
            For Each childConsumerId As String In accessibleBinding.ComposedThroughConsumerIds
                If behavior Is Nothing OrElse Not behavior.ProvedConsumerIds.Contains(childConsumerId) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        ComposedRangeCode,
                        accessibleBinding.ConsumerId & " accessibility virtual-range proof requires child proof: " & childConsumerId,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                    Return False
                End If
            Next

            Return accessibleBinding.UsesScrollToIndexBridge AndAlso
                   accessibleBinding.ExposesLogicalPositionMetadata AndAlso
                   accessibleBinding.KeepsSnapshotBoundedToRealizedRange
        End Function

        ''' <summary>
        ''' Rejects the request when it is absent, when its index differs from the expected item or
        ''' row, when it would not move the viewport (offset 0 or less), or when the total extent
        ''' fits in one viewport, because then nothing is off-screen.
        ''' </summary>
        Private Shared Function AssertScrollBridge(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            scrollRequest As DRAVOLIOVirtualizationScrollRequest,
            expectedRequestIndex As Integer,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            If scrollRequest Is Nothing OrElse
               scrollRequest.Index <> expectedRequestIndex OrElse
               scrollRequest.TargetOffsetPx <= 0.0F OrElse
               scrollRequest.TotalExtentPx <= accessibleBinding.ViewportExtentPx Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    OffscreenBridgeCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected scroll-to-index bridge for an off-screen logical item.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Three ordered checks, each returning at its first failure with one finding tagged by the
        ''' scenario name: the plan is present and non-empty, the realized count is between 1 and
        ''' the budget (16 linear items or 11 tile rows), and fewer items are realized than exist.
        ''' </summary>
        Private Shared Function AssertBoundedSnapshot(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            scenario As String,
            plan As DRAVOLIOVirtualizationRealizationPlan,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            If plan Is Nothing OrElse plan.Range Is Nothing OrElse plan.IsEmpty Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    BoundedSnapshotCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected empty plan for " & scenario & ".",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            If plan.RealizedCount <= 0 OrElse plan.RealizedCount > accessibleBinding.MaxRealizedRequestCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    BoundedSnapshotCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected unbounded realized snapshot for " & scenario & ".",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            ' This can only fire when the budget is at least the logical count, because the check
            ' above already caps the realized count at the budget.
            If plan.RealizedCount >= accessibleBinding.LogicalItemCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    BoundedSnapshotCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected snapshot because it collapsed virtual range semantics to all logical items.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            Return True
        End Function

        Private Shared Function AssertRangeContainsLogicalTarget(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            plan As DRAVOLIOVirtualizationRealizationPlan,
            targetIndex As Integer,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            ' A null plan or range fails here too, so a failed target plan is reported both as an
            ' unbounded snapshot and as a missed target.
            If plan Is Nothing OrElse plan.Range Is Nothing OrElse Not plan.Range.Contains(targetIndex) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    OffscreenBridgeCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected realized range after off-screen navigation because it does not contain the target logical index.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            Return True
        End Function

        Private Shared Function AssertLogicalPositionMetadata(
            accessibleBinding As DRAVOLIOVirtualizationAccessibleRangeBinding,
            index As Integer,
            count As Integer,
            findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As Boolean

            ' Non-tile consumers must report the full logical count. Tile grids may pass a
            ' different count, such as their row count.
            If count <> accessibleBinding.LogicalItemCount AndAlso Not accessibleBinding.IsTileGrid Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    LogicalMetadataCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected logical count metadata.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            ' For example, row index 19999 passes only when the resolved row count is greater than
            ' 19999.
            If count <= 0 OrElse index < 0 OrElse index >= count Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    LogicalMetadataCode,
                    accessibleBinding.ConsumerId & " accessibility proof rejected logical position metadata outside the virtual range.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' The theme context for PrepareGridPlan uses fixed 1.0 values, a fresh typography and
        ''' ThemeManager.CurrentCore, so the tile plans follow whichever core theme is current.
        ''' </summary>
        Private Shared Function CreateThemeContext() As DRAVOLIOThemeContext
            Return New DRAVOLIOThemeContext(1.0F, New DRAVOLIOTypography(1.0F), ThemeManager.CurrentCore, 1)
        End Function

        Private Shared Function ResolveLinearRealizationBudget() As Integer
            ' 320 / 32 = 10 visible items, plus 2 overscan on each side, plus 2 spare: 10 + 4 + 2
            ' = 16.
            Return CInt(Math.Ceiling(LinearViewportExtentPx / LinearEstimatedExtentPx)) + LinearOverscanItemCount * 2 + 2
        End Function

        Private Shared Function ResolveTileRowRealizationBudget() As Integer
            ' 480 / 96 = 5 visible rows, plus 2 × 2 overscan, plus 2 spare = 11 rows. Ceiling
            ' counts a partly visible row as a whole row.
            Return CInt(Math.Ceiling(TileViewportHeightPx / TileRowExtentPx)) + TileOverscanRowCount * 2 + 2
        End Function

    End Class
End Namespace
