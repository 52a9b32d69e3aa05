' Holds the result of each virtualization gate and decides from them whether the virtualization
' work meets the commercial proof bar. The constructor stores each report once into read-only
' properties. Each ProofReady property tests one report for Nothing and for a readiness flag, and
' most also test minimum counts taken from the constants below. The binding checks search the
' integration report's bindings for specific consumer ids. IsReadyForCommercialLockdown joins all
' of these with AndAlso, so one missing report or one count below its floor makes the whole result
' False.
Option Strict On
Option Explicit On

Namespace Virtualization
Friend NotInheritable Class DRAVOLIOVirtualizationCommercialProofReport

	''' <summary>
	''' These are minimum thresholds, each compared with &gt;=, so a report that exceeds a floor
	''' still passes. Some floors are reused across checks: RequiredSharedControllerConsumersValue
	''' (7) is the 6 active plus 1 composed consumers, and it also gates the behavior proof count
	''' and the shared-controller windowing surfaces.
	''' </summary>
	Friend Const RequiredBenchmarkScenarioCountValue As Integer = 7
	Friend Const RequiredMaxLogicalItemCountValue As Integer = 100000
	Friend Const RequiredActiveSharedControllerConsumersValue As Integer = 6
	Friend Const RequiredComposedSharedControllerConsumersValue As Integer = 1
	Friend Const RequiredSharedControllerConsumersValue As Integer = 7
	''' <summary>
	''' The 12 windowing surfaces equal the 7 shared-controller surfaces plus the 5 domain-specific
	''' surfaces, and LargeDataWindowingProofReady checks each of those counts separately.
	''' </summary>
	Friend Const RequiredLargeDataWindowingSurfacesValue As Integer = 12
	Friend Const RequiredDomainSpecificWindowingSurfacesValue As Integer = 5
	''' <summary>
	''' Applied twice in LargeDataWindowingCatalogCoverageProofReady: once to the count of compiled
	''' domain gate types and once to the count of catalog routes.
	''' </summary>
	Friend Const RequiredCompiledDomainWindowingGateCountValue As Integer = 5
	Friend Const RequiredConsumerDiagnosticContextCountValue As Integer = 11
	Friend Const RequiredConsumerDiagnosticCodeCountValue As Integer = 11
	Friend Const RequiredProjectionScopeSurfaceCountValue As Integer = 2
	Friend Const RequiredAccessibleRangeSurfaceCountValue As Integer = 7
	Friend Const RequiredListViewBoundedMeasurementLogicalItemCountValue As Integer = 100000
	Friend Const RequiredTileBoxSinglePlanningLogicalItemCountValue As Integer = 100000
	Friend Const RequiredProjectionScaleLogicalItemCountValue As Integer = 100000
	Friend Const RequiredActiveBehaviorDimensionCountValue As Integer = 10
	''' <summary>
	''' The 7 governed consumers equal 5 control-runtime dispatcher consumers plus 1 float-session
	''' dispatcher consumer plus 1 composed child consumer, which are the three floors below.
	''' </summary>
	Friend Const RequiredLifecycleGovernedConsumerCountValue As Integer = 7
	Friend Const RequiredLifecycleControlRuntimeDispatcherConsumerCountValue As Integer = 5
	Friend Const RequiredLifecycleFloatSessionDispatcherConsumerCountValue As Integer = 1
	Friend Const RequiredLifecycleComposedChildConsumerCountValue As Integer = 1
	''' <summary>
	''' Compared with the sum of resize and scroll passes, not with either count alone.
	''' </summary>
	Friend Const RequiredDataGridRenderInvalidationPassCountValue As Integer = 8

	''' <summary>
	''' Only stores references and runs no validation, so a Nothing report is accepted here and
	''' shows up later only as a False ProofReady result.
	''' </summary>
	Friend Sub New(benchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary,
				   integrationReport As DRAVOLIOVirtualizationIntegrationReport,
				   professionalReadinessReport As DRAVOLIOVirtualizationReadinessReport,
				   Optional consumerBehaviorReport As DRAVOLIOVirtualizationConsumerBehaviorReport = Nothing,
				   Optional listViewBoundedMeasurementReport As DRAVOLIOListViewBoundedMeasurementReport = Nothing,
				   Optional tileBoxSinglePlanningReport As DRAVOLIOTileBoxSinglePlanningReport = Nothing,
				   Optional consumerLifecycleReport As DRAVOLIOVirtualizationConsumerLifecycleReport = Nothing,
				   Optional largeDataWindowingReport As DRAVOLIOLargeDataWindowingReport = Nothing,
				   Optional largeDataWindowingCatalogCoverageReport As DRAVOLIOLargeDataWindowingCatalogCoverageReport = Nothing,
				   Optional consumerDiagnosticsReport As DRAVOLIOVirtualizationConsumerDiagnosticsReport = Nothing,
				   Optional projectionScopeReport As DRAVOLIOVirtualizationProjectionScopeReport = Nothing,
				   Optional projectionScaleReport As DRAVOLIOVirtualizationProjectionScaleReport = Nothing,
				   Optional accessibleRangeReport As DRAVOLIOVirtualizationAccessibleRangeReport = Nothing,
				   Optional dataGridRenderInvalidationCoalescingReport As DRAVOLIODataGridRenderInvalidationCoalescingReport = Nothing)

		' These assignments set the backing fields of the read-only auto-properties below. Only
		' the constructor can set them, so a report's properties never change after creation.
		_BenchmarkSummary = benchmarkSummary
		_IntegrationReport = integrationReport
		_ProfessionalReadinessReport = professionalReadinessReport
		_ConsumerBehaviorReport = consumerBehaviorReport
		_ListViewBoundedMeasurementReport = listViewBoundedMeasurementReport
		_TileBoxSinglePlanningReport = tileBoxSinglePlanningReport
		_ConsumerLifecycleReport = consumerLifecycleReport
		_LargeDataWindowingReport = largeDataWindowingReport
		_LargeDataWindowingCatalogCoverageReport = largeDataWindowingCatalogCoverageReport
		_ConsumerDiagnosticsReport = consumerDiagnosticsReport
		_ProjectionScopeReport = projectionScopeReport
		_ProjectionScaleReport = projectionScaleReport
		_AccessibleRangeReport = accessibleRangeReport
		_DataGridRenderInvalidationCoalescingReport = dataGridRenderInvalidationCoalescingReport
	End Sub

	''' <summary>
	''' Any of these report properties may be Nothing, and every check below tests for that before
	''' reading members.
	''' </summary>
	Friend ReadOnly Property BenchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary

	Friend ReadOnly Property IntegrationReport As DRAVOLIOVirtualizationIntegrationReport

	Friend ReadOnly Property ProfessionalReadinessReport As DRAVOLIOVirtualizationReadinessReport

	Friend ReadOnly Property ConsumerBehaviorReport As DRAVOLIOVirtualizationConsumerBehaviorReport

	Friend ReadOnly Property ListViewBoundedMeasurementReport As DRAVOLIOListViewBoundedMeasurementReport

	Friend ReadOnly Property TileBoxSinglePlanningReport As DRAVOLIOTileBoxSinglePlanningReport

	Friend ReadOnly Property ConsumerLifecycleReport As DRAVOLIOVirtualizationConsumerLifecycleReport

	Friend ReadOnly Property LargeDataWindowingReport As DRAVOLIOLargeDataWindowingReport

	Friend ReadOnly Property LargeDataWindowingCatalogCoverageReport As DRAVOLIOLargeDataWindowingCatalogCoverageReport

	Friend ReadOnly Property ConsumerDiagnosticsReport As DRAVOLIOVirtualizationConsumerDiagnosticsReport

	Friend ReadOnly Property ProjectionScopeReport As DRAVOLIOVirtualizationProjectionScopeReport

	Friend ReadOnly Property ProjectionScaleReport As DRAVOLIOVirtualizationProjectionScaleReport

	Friend ReadOnly Property AccessibleRangeReport As DRAVOLIOVirtualizationAccessibleRangeReport

	Friend ReadOnly Property DataGridRenderInvalidationCoalescingReport As DRAVOLIODataGridRenderInvalidationCoalescingReport

	''' <summary>
	''' Exposes the constant through an instance property, so holders of a report can read the floor
	''' it was judged against; the following properties repeat this pattern.
	''' </summary>
	Friend ReadOnly Property RequiredBenchmarkScenarioCount As Integer
		Get
			Return RequiredBenchmarkScenarioCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredMaxLogicalItemCount As Integer
		Get
			Return RequiredMaxLogicalItemCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredActiveSharedControllerConsumers As Integer
		Get
			Return RequiredActiveSharedControllerConsumersValue
		End Get
	End Property

	Friend ReadOnly Property RequiredComposedSharedControllerConsumers As Integer
		Get
			Return RequiredComposedSharedControllerConsumersValue
		End Get
	End Property

	Friend ReadOnly Property RequiredSharedControllerConsumers As Integer
		Get
			Return RequiredSharedControllerConsumersValue
		End Get
	End Property

	Friend ReadOnly Property RequiredLargeDataWindowingSurfaces As Integer
		Get
			Return RequiredLargeDataWindowingSurfacesValue
		End Get
	End Property

	Friend ReadOnly Property RequiredDomainSpecificWindowingSurfaces As Integer
		Get
			Return RequiredDomainSpecificWindowingSurfacesValue
		End Get
	End Property

	Friend ReadOnly Property RequiredCompiledDomainWindowingGateCount As Integer
		Get
			Return RequiredCompiledDomainWindowingGateCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredConsumerDiagnosticContextCount As Integer
		Get
			Return RequiredConsumerDiagnosticContextCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredConsumerDiagnosticCodeCount As Integer
		Get
			Return RequiredConsumerDiagnosticCodeCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredProjectionScopeSurfaceCount As Integer
		Get
			Return RequiredProjectionScopeSurfaceCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredAccessibleRangeSurfaceCount As Integer
		Get
			Return RequiredAccessibleRangeSurfaceCountValue
		End Get
	End Property

	Friend ReadOnly Property RequiredActiveBehaviorDimensionCount As Integer
		Get
			Return RequiredActiveBehaviorDimensionCountValue
		End Get
	End Property

	''' <summary>
	''' Returns the literal 7 instead of reading RequiredLifecycleGovernedConsumerCountValue, which
	''' ConsumerLifecycleProofReady uses. The two hold the same number and must be changed together
	''' to stay equal.
	''' </summary>
	Friend ReadOnly Property RequiredLifecycleGovernedConsumerCount As Integer
		Get
			Return 7
		End Get
	End Property

	''' <summary>
	''' The Nothing test comes first and AndAlso short-circuits, so no member is read from a missing
	''' summary. For example, IsCommercialProofReady True with 7 scenarios but a MaxLogicalItemCount
	''' of 50000 fails the 100000 floor and returns False.
	''' </summary>
	Friend ReadOnly Property BenchmarkProofReady As Boolean
		Get
			Return Not (BenchmarkSummary Is Nothing) _
				AndAlso BenchmarkSummary.IsCommercialProofReady _
				AndAlso BenchmarkSummary.ScenarioCount >= RequiredBenchmarkScenarioCountValue _
				AndAlso BenchmarkSummary.MaxLogicalItemCount >= RequiredMaxLogicalItemCountValue
		End Get
	End Property

	''' <summary>
	''' Each of the three consumer counts must reach its own floor. For example, 7 active and 0
	''' composed consumers fails even though the shared total reaches 7.
	''' </summary>
	Friend ReadOnly Property ConsumerIntegrationReady As Boolean
		Get
			Return Not (IntegrationReport Is Nothing) _
				AndAlso IntegrationReport.ReadyForDataGridFoundation _
				AndAlso IntegrationReport.ActiveSharedControllerConsumerCount >= RequiredActiveSharedControllerConsumersValue _
				AndAlso IntegrationReport.ComposedSharedControllerConsumerCount >= RequiredComposedSharedControllerConsumersValue _
				AndAlso IntegrationReport.SharedControllerConsumerCount >= RequiredSharedControllerConsumersValue
		End Get
	End Property

	Friend ReadOnly Property ProfessionalReadinessReady As Boolean
		Get
			Return Not (ProfessionalReadinessReport Is Nothing) AndAlso ProfessionalReadinessReport.IsReady
		End Get
	End Property

	''' <summary>
	''' Besides the proved counts, the report's own RequiredActiveBehaviorDimensionCount must be at
	''' least 10. A behavior gate that demanded fewer dimensions per consumer therefore cannot pass,
	''' even if every consumer met that smaller demand.
	''' </summary>
	Friend ReadOnly Property ConsumerBehaviorProofReady As Boolean
		Get
			Return Not (ConsumerBehaviorReport Is Nothing) AndAlso ConsumerBehaviorReport.IsReady AndAlso
				ConsumerBehaviorReport.ActiveSharedControllerProofCount >= RequiredActiveSharedControllerConsumersValue AndAlso
				ConsumerBehaviorReport.ComposedSharedControllerProofCount >= RequiredComposedSharedControllerConsumersValue AndAlso
				ConsumerBehaviorReport.ProvedConsumerCount >= RequiredSharedControllerConsumersValue AndAlso
				ConsumerBehaviorReport.RequiredActiveBehaviorDimensionCount >= RequiredActiveBehaviorDimensionCountValue AndAlso
				ConsumerBehaviorReport.AllActiveConsumersProvedRequiredBehaviorDimensions AndAlso
				ConsumerBehaviorReport.AllComposedConsumersProvedThroughChildren
		End Get
	End Property

	''' <summary>
	''' Needs a run over at least 100000 items plus three proof flags, so a ready report built over
	''' 99999 items still returns False.
	''' </summary>
	Friend ReadOnly Property ListViewBoundedMeasurementProofReady As Boolean
		Get
			Return Not (ListViewBoundedMeasurementReport Is Nothing) AndAlso ListViewBoundedMeasurementReport.IsReady AndAlso
				ListViewBoundedMeasurementReport.LogicalItemCount >= RequiredListViewBoundedMeasurementLogicalItemCountValue AndAlso
				ListViewBoundedMeasurementReport.Proves100kVariableHeightInvalidation AndAlso
				ListViewBoundedMeasurementReport.IsResolverMeasurementBounded AndAlso
				ListViewBoundedMeasurementReport.IsCacheMeasurementSparse
		End Get
	End Property

	''' <summary>
	''' The TileBox report must be ready, cover at least 100000 items and affirm all three planning
	''' flags, including that scroll extent is resolved before planning.
	''' </summary>
	Friend ReadOnly Property TileBoxSinglePlanningProofReady As Boolean
		Get
			Return Not (TileBoxSinglePlanningReport Is Nothing) AndAlso TileBoxSinglePlanningReport.IsReady AndAlso
				TileBoxSinglePlanningReport.LogicalItemCount >= RequiredTileBoxSinglePlanningLogicalItemCountValue AndAlso
				TileBoxSinglePlanningReport.Proves100kTileGridSinglePlanning AndAlso
				TileBoxSinglePlanningReport.ProvesScrollExtentResolvedBeforePlanning AndAlso
				TileBoxSinglePlanningReport.ProvesBoundedTileGridRealization
		End Get
	End Property

	''' <summary>
	''' Each count is a floor checked on its own, so extra consumers never cause a failure. For
	''' example, 7 governed, 5 control-runtime, 1 float-session and 1 composed consumers passes when
	''' both All flags are True.
	''' </summary>
	Friend ReadOnly Property ConsumerLifecycleProofReady As Boolean
		Get
			Return Not (ConsumerLifecycleReport Is Nothing) AndAlso ConsumerLifecycleReport.IsReady AndAlso
				ConsumerLifecycleReport.GovernedConsumerCount >= RequiredLifecycleGovernedConsumerCountValue AndAlso
				ConsumerLifecycleReport.ActiveControlRuntimeDispatcherConsumerCount >= RequiredLifecycleControlRuntimeDispatcherConsumerCountValue AndAlso
				ConsumerLifecycleReport.FloatSessionDispatcherConsumerCount >= RequiredLifecycleFloatSessionDispatcherConsumerCountValue AndAlso
				ConsumerLifecycleReport.ComposedChildLifecycleConsumerCount >= RequiredLifecycleComposedChildConsumerCountValue AndAlso
				ConsumerLifecycleReport.AllActiveConsumersHaveOfficialDispatcherLifecycle AndAlso
				ConsumerLifecycleReport.AllComposedConsumersHaveChildLifecycleProof
		End Get
	End Property

	''' <summary>
	''' Total, shared-controller and domain-specific surface counts are checked separately, so 12
	''' total surfaces with only 4 domain-specific ones returns False.
	''' </summary>
	Friend ReadOnly Property LargeDataWindowingProofReady As Boolean
		Get
			Return Not (LargeDataWindowingReport Is Nothing) AndAlso LargeDataWindowingReport.IsReady AndAlso
				LargeDataWindowingReport.ProvedSurfaceCount >= RequiredLargeDataWindowingSurfacesValue AndAlso
				LargeDataWindowingReport.ProvedSharedControllerSurfaceCount >= RequiredSharedControllerConsumersValue AndAlso
				LargeDataWindowingReport.ProvedDomainSpecificWindowingSurfaceCount >= RequiredDomainSpecificWindowingSurfacesValue
		End Get
	End Property

	''' <summary>
	''' Compiled gate types and catalog routes must each number at least 5. The two All flags must
	''' confirm the mapping in both directions: compiled gate to catalog, and catalog route to
	''' compiled gate.
	''' </summary>
	Friend ReadOnly Property LargeDataWindowingCatalogCoverageProofReady As Boolean
		Get
			Return Not (LargeDataWindowingCatalogCoverageReport Is Nothing) AndAlso LargeDataWindowingCatalogCoverageReport.IsReady AndAlso
				LargeDataWindowingCatalogCoverageReport.CompiledDomainWindowingGateTypeCount >= RequiredCompiledDomainWindowingGateCountValue AndAlso
				LargeDataWindowingCatalogCoverageReport.CatalogDomainProofRouteCount >= RequiredCompiledDomainWindowingGateCountValue AndAlso
				LargeDataWindowingCatalogCoverageReport.AllCompiledDomainWindowingGatesCataloged AndAlso
				LargeDataWindowingCatalogCoverageReport.AllCatalogDomainRoutesResolveToCompiledGates
		End Get
	End Property

	''' <summary>
	''' Both what the diagnostics report requires and what it publishes must reach 11, for contexts
	''' and for codes alike. A report with low requirements cannot pass just by publishing what it
	''' asked for.
	''' </summary>
	Friend ReadOnly Property ConsumerDiagnosticsProofReady As Boolean
		Get
			Return Not (ConsumerDiagnosticsReport Is Nothing) AndAlso ConsumerDiagnosticsReport.IsReady AndAlso
				ConsumerDiagnosticsReport.RequiredDiagnosticContextCount >= RequiredConsumerDiagnosticContextCountValue AndAlso
				ConsumerDiagnosticsReport.PublishedDiagnosticContextCount >= RequiredConsumerDiagnosticContextCountValue AndAlso
				ConsumerDiagnosticsReport.RequiredDiagnosticCodeCount >= RequiredConsumerDiagnosticCodeCountValue AndAlso
				ConsumerDiagnosticsReport.PublishedDiagnosticCodeCount >= RequiredConsumerDiagnosticCodeCountValue
		End Get
	End Property

	''' <summary>
	''' Needs at least 2 projection-scope surfaces and at least 2 surface-owned projections, plus
	''' three flags on ownership and explicit full passes; scale is judged separately by
	''' ProjectionScaleProofReady.
	''' </summary>
	Friend ReadOnly Property ProjectionScopeProofReady As Boolean
		Get
			Return Not (ProjectionScopeReport Is Nothing) AndAlso ProjectionScopeReport.IsReady AndAlso
				ProjectionScopeReport.ProjectionScopeSurfaceCount >= RequiredProjectionScopeSurfaceCountValue AndAlso
				ProjectionScopeReport.SurfaceOwnedProjectionCount >= RequiredProjectionScopeSurfaceCountValue AndAlso
				ProjectionScopeReport.NoVirtualizationCoreProjectionOwnership AndAlso
				ProjectionScopeReport.AllProjectionScaleRequiresSeparateGate AndAlso
				ProjectionScopeReport.AllFullProjectionPassesAreExplicit
		End Get
	End Property

	''' <summary>
	''' Checks a run over at least 100000 items for both the filter/sort/group path and the
	''' tree-expand path, each independent from render, plus the flag that there is no render-window
	''' dependency.
	''' </summary>
	Friend ReadOnly Property ProjectionScaleProofReady As Boolean
		Get
			Return Not (ProjectionScaleReport Is Nothing) AndAlso ProjectionScaleReport.IsReady AndAlso
				ProjectionScaleReport.LogicalItemCount >= RequiredProjectionScaleLogicalItemCountValue AndAlso
				ProjectionScaleReport.Proves100kDataViewFilterSortGroupIndependentFromRender AndAlso
				ProjectionScaleReport.Proves100kTreeExpandIndependentFromRender AndAlso
				ProjectionScaleReport.NoRenderWindowDependency
		End Get
	End Property

	''' <summary>
	''' Reuses the active (6) and composed (1) shared-controller floors for the active and composed
	''' proof counts, while both surface counts use their own floor of 7.
	''' </summary>
	Friend ReadOnly Property AccessibleRangeProofReady As Boolean
		Get
			Return Not (AccessibleRangeReport Is Nothing) AndAlso AccessibleRangeReport.IsReady AndAlso
				AccessibleRangeReport.AccessibleRangeSurfaceCount >= RequiredAccessibleRangeSurfaceCountValue AndAlso
				AccessibleRangeReport.ProvedAccessibleRangeSurfaceCount >= RequiredAccessibleRangeSurfaceCountValue AndAlso
				AccessibleRangeReport.ActiveAccessibleRangeProofCount >= RequiredActiveSharedControllerConsumersValue AndAlso
				AccessibleRangeReport.ComposedAccessibleRangeProofCount >= RequiredComposedSharedControllerConsumersValue AndAlso
				AccessibleRangeReport.AllBindingsExposeLogicalPositionMetadata AndAlso
				AccessibleRangeReport.AllBindingsUseScrollToIndexBridge AndAlso
				AccessibleRangeReport.AllSnapshotsBoundedToRealizedRange
		End Get
	End Property

	''' <summary>
	''' Resize and scroll passes are summed before the comparison with 8, so 3 resize plus 5 scroll
	''' passes qualifies while 4 plus 3 does not. Both forwarding flags must also hold.
	''' </summary>
	Friend ReadOnly Property DataGridRenderInvalidationCoalescingProofReady As Boolean
		Get
			Return Not (DataGridRenderInvalidationCoalescingReport Is Nothing) AndAlso DataGridRenderInvalidationCoalescingReport.IsReady AndAlso
				DataGridRenderInvalidationCoalescingReport.ResizePassCount + DataGridRenderInvalidationCoalescingReport.ScrollPassCount >= RequiredDataGridRenderInvalidationPassCountValue AndAlso
				DataGridRenderInvalidationCoalescingReport.NoRenderPhaseInvalidationForwarded AndAlso
				DataGridRenderInvalidationCoalescingReport.OutsideRenderInvalidationStillForwarded
		End Get
	End Property

	''' <summary>
	''' Count &gt; 0 is needed because All returns True on an empty sequence, so without it a report
	''' with no bindings would pass. Every binding must require both the auto-invalidation
	''' coordinator and the consumer boundary audit.
	''' </summary>
	Friend ReadOnly Property AllBindingsRequireInvalidationAndBoundaryAudit As Boolean
		Get
			Return Not (IntegrationReport Is Nothing) AndAlso
				IntegrationReport.Bindings IsNot Nothing AndAlso
				IntegrationReport.Bindings.Count > 0 AndAlso
				IntegrationReport.Bindings.All(Function(binding) binding.RequiresAutoInvalidationCoordinator AndAlso
																 binding.RequiresConsumerBoundaryAudit)
		End Get
	End Property

	''' <summary>
	''' The id comparison is ordinal, so only an exact, case-sensitive "DRAVOLIOTreeView" counts.
	''' That binding must also consume the shared controller and use the hierarchical
	''' visible-projection extent strategy. Any returns False when no binding qualifies, including
	''' when the list is empty.
	''' </summary>
	Friend ReadOnly Property HasHierarchicalTreeProof As Boolean
		Get
			Return Not (IntegrationReport Is Nothing) AndAlso
				IntegrationReport.Bindings IsNot Nothing AndAlso
				IntegrationReport.Bindings.Any(Function(binding) String.Equals(binding.Id, "DRAVOLIOTreeView", StringComparison.Ordinal) AndAlso
															   binding.ConsumesSharedController AndAlso
															   binding.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection)
		End Get
	End Property

	''' <summary>
	''' Same shape as HasHierarchicalTreeProof, but for the exact id "DRAVOLIOTileBox" with the
	''' tile-grid measured-cells extent strategy.
	''' </summary>
	Friend ReadOnly Property HasTileGridProof As Boolean
		Get
			Return Not (IntegrationReport Is Nothing) AndAlso
				IntegrationReport.Bindings IsNot Nothing AndAlso
				IntegrationReport.Bindings.Any(Function(binding) String.Equals(binding.Id, "DRAVOLIOTileBox", StringComparison.Ordinal) AndAlso
															   binding.ConsumesSharedController AndAlso
															   binding.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells)
		End Get
	End Property

	''' <summary>
	''' The FileExplorer binding must be in the composed stage and must list both "DRAVOLIOTreeView" and
	''' "DRAVOLIOListView" as composed-through consumers.
	''' </summary>
	Friend ReadOnly Property HasComposedFileExplorerProof As Boolean
		Get
			' Besides the stage and composed-through ids named in the summary, the id must match
			' ordinally and the binding must report IsComposedSharedControllerConsumer True.
			Return Not (IntegrationReport Is Nothing) AndAlso
				IntegrationReport.Bindings IsNot Nothing AndAlso
				IntegrationReport.Bindings.Any(Function(binding) String.Equals(binding.Id, "DRAVOLIOFileExplorerView", StringComparison.Ordinal) AndAlso
															   binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer AndAlso
															   binding.IsComposedSharedControllerConsumer AndAlso
															   binding.ComposedThroughConsumerIds.Contains("DRAVOLIOTreeView") AndAlso
															   binding.ComposedThroughConsumerIds.Contains("DRAVOLIOListView"))
		End Get
	End Property

	''' <summary>
	''' Joins all 18 checks with AndAlso and stops at the first False. A report built through
	''' Evaluate with only the three positional reports returns False, because
	''' ConsumerBehaviorProofReady already fails on Nothing.
	''' </summary>
	Friend ReadOnly Property IsReadyForCommercialLockdown As Boolean
		Get
			Return BenchmarkProofReady AndAlso
				   ConsumerIntegrationReady AndAlso
				   ProfessionalReadinessReady AndAlso
				   ConsumerBehaviorProofReady AndAlso
				   ListViewBoundedMeasurementProofReady AndAlso
				   TileBoxSinglePlanningProofReady AndAlso
				   ConsumerLifecycleProofReady AndAlso
				   LargeDataWindowingProofReady AndAlso
				   LargeDataWindowingCatalogCoverageProofReady AndAlso
				   ConsumerDiagnosticsProofReady AndAlso
				   ProjectionScopeProofReady AndAlso
				   ProjectionScaleProofReady AndAlso
				   AccessibleRangeProofReady AndAlso
				   DataGridRenderInvalidationCoalescingProofReady AndAlso
				   AllBindingsRequireInvalidationAndBoundaryAudit AndAlso
				   HasHierarchicalTreeProof AndAlso
				   HasTileGridProof AndAlso
				   HasComposedFileExplorerProof
		End Get
	End Property

	''' <summary>
	''' Fixed text summarizing the proof bar. It reads no report, so it is the same whether
	''' IsReadyForCommercialLockdown is True or False.
	''' </summary>
	Friend ReadOnly Property CommercialProofLabel As String
		Get
			Return "Virtualization commercial proof: 100k benchmark, bounded realization, 100k DRAVOLIOListView variable-height bounded measurement invalidation, 100k DRAVOLIOTileBox single-planning proof, 6 active shared-controller consumers, 10 behavior dimensions per active consumer, unified dispatcher/lifecycle proof for 7 catalog consumers, 1 composed FileExplorer consumer, executed behavior proof, 5 domain-specific large-data windowing proofs, compiled catalog coverage for all domain-specific WindowingGate routes, structured consumer diagnostic-code proof, strict consumer diagnostics, explicit projection-scope ownership, 100k source/projection scale proof, accessible virtual-range navigation, and DataGrid render/layout invalidation coalescing."
		End Get
	End Property

End Class
End Namespace
