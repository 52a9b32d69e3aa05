' Builds the commercial virtualization proof report by running the default benchmark and gates and
' passing their results to a single report constructor. EvaluateDefault runs the benchmark suite
' once and uses its raw results twice: summarized for the report, and passed whole to the
' professional readiness gate. It also computes the consumer behavior report before the two gates
' that take it as input. Evaluate only wraps the reports it is given, so callers can supply
' prepared or partial results. The readiness decision itself is made by the report's properties.
Option Strict On
Option Explicit On

Namespace Virtualization
''' <summary>
''' Shared-only helper; the private constructor below keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DRAVOLIOVirtualizationCommercialProofGate

	Private Sub New()
	End Sub

	Friend Shared Function EvaluateDefault() As DRAVOLIOVirtualizationCommercialProofReport
		' The raw results are kept, not just the summary, because the professional readiness gate
		' below needs them.
		Dim benchmarkResults = DRAVOLIOVirtualizationBenchmarkSuite.RunDefault()
		Dim benchmarkSummary = DRAVOLIOVirtualizationBenchmarkSuite.Summarize(benchmarkResults)
		Dim integrationReport = DRAVOLIOVirtualizationIntegrationGate.EvaluateCurrentConsumers()
		Dim professionalReadinessReport = DRAVOLIOVirtualizationProfessionalReadinessGate.Evaluate(
			benchmarkResults,
			DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
		' Must run before the large-data windowing and accessible-range gates, which both receive
		' this report as an argument.
		Dim consumerBehaviorReport = DRAVOLIOVirtualizationConsumerBehaviorGate.EvaluateCurrentConsumers()
		Dim listViewBoundedMeasurementReport = DRAVOLIOListViewBoundedMeasurementGate.EvaluateDefault()
		Dim tileBoxSinglePlanningReport = DRAVOLIOTileBoxSinglePlanningGate.EvaluateDefault()
		Dim consumerLifecycleReport = DRAVOLIOVirtualizationConsumerLifecycleGate.EvaluateCurrentConsumers()
		Dim largeDataWindowingReport = DRAVOLIOLargeDataWindowingGate.EvaluateCurrentSurfaces(consumerBehaviorReport)
		Dim largeDataWindowingCatalogCoverageReport = DRAVOLIOLargeDataWindowingCatalogCoverageGate.EvaluateCurrentCatalog()
		Dim consumerDiagnosticsReport = DRAVOLIOVirtualizationConsumerDiagnosticsGate.EvaluateCriticalConsumers()
		Dim projectionScopeReport = DRAVOLIOVirtualizationProjectionScopeGate.EvaluateCurrentScopes()
		Dim projectionScaleReport = DRAVOLIOVirtualizationProjectionScaleGate.EvaluateDefault()
		Dim accessibleRangeReport = DRAVOLIOVirtualizationAccessibleRangeGate.EvaluateCurrentConsumers(consumerBehaviorReport)
		Dim dataGridRenderInvalidationCoalescingReport = DRAVOLIODataGridRenderInvalidationCoalescingGate.EvaluateDefault()

		' Arguments follow Evaluate's parameter list by position, and every report produced above
		' is passed, so none of the optional slots is left as Nothing.
		Return Evaluate(benchmarkSummary, integrationReport, professionalReadinessReport, consumerBehaviorReport, listViewBoundedMeasurementReport, tileBoxSinglePlanningReport, consumerLifecycleReport, largeDataWindowingReport, largeDataWindowingCatalogCoverageReport, consumerDiagnosticsReport, projectionScopeReport, projectionScaleReport, accessibleRangeReport, dataGridRenderInvalidationCoalescingReport)
	End Function

	''' <summary>
	''' Only the first three reports are positional. Any optional report left out stays Nothing,
	''' which makes its matching ProofReady property False and therefore makes
	''' IsReadyForCommercialLockdown False.
	''' </summary>
	Friend Shared Function Evaluate(benchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary,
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
									Optional dataGridRenderInvalidationCoalescingReport As DRAVOLIODataGridRenderInvalidationCoalescingReport = Nothing) As DRAVOLIOVirtualizationCommercialProofReport

		Return New DRAVOLIOVirtualizationCommercialProofReport(
			benchmarkSummary,
			integrationReport,
			professionalReadinessReport,
			consumerBehaviorReport,
			listViewBoundedMeasurementReport,
			tileBoxSinglePlanningReport,
			consumerLifecycleReport,
			largeDataWindowingReport,
			largeDataWindowingCatalogCoverageReport,
			consumerDiagnosticsReport,
			projectionScopeReport,
			projectionScaleReport,
			accessibleRangeReport,
			dataGridRenderInvalidationCoalescingReport)
	End Function

End Class
End Namespace
