' Assembles a read-only diagnostics dashboard snapshot as a fixed list of metric rows.
' CreateCurrent and the CreateSnapshot overloads all end in the four-argument CreateSnapshot. It
' replaces a missing performance snapshot with a live one and a missing layout snapshot with the
' Empty instance. It then adds six core rows, five virtualization rows and five baseline benchmark
' rows, sixteen in all. Each row carries a value, unit, source name, availability flag and warning
' flag, and DRAVOLIODiagnosticsDashboardSnapshot reads those flags to decide whether the dashboard
' is ready to display.
Imports Privarex.UI.Performance
Imports Privarex.UI.Virtualization

Namespace DiagnosticsDashboard
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardBuilder

        ''' <summary>
        ''' This becomes the SourceName of every snapshot this builder produces.
        ''' </summary>
        Friend Const OfficialDashboardName As String = "Privarex UI Diagnostics Dashboard Foundation"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Captures the performance state at call time. The optional inputs may be Nothing;
        ''' CreateSnapshot then supplies fallbacks or marks the related rows unavailable.
        ''' </summary>
        Friend Shared Function CreateCurrent(Optional layoutSnapshot As DRAVOLIODiagnosticsDashboardLayoutSnapshot = Nothing,
                                             Optional virtualizationSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot = Nothing,
                                             Optional baselineBenchmarkReport As DRAVOLIOPerformanceBaselineBenchmarkReport = Nothing) As DRAVOLIODiagnosticsDashboardSnapshot
            Return CreateSnapshot(DRAVOLIOPerformanceSystem.CreateSnapshot(),
                                  layoutSnapshot,
                                  virtualizationSnapshot,
                                  baselineBenchmarkReport)
        End Function

        ''' <summary>
        ''' This overload takes no baseline report. The Nothing report goes through FromReport and,
        ''' if that yields Nothing, the Unavailable reference, so the baseline rows are still added.
        ''' </summary>
        Friend Shared Function CreateSnapshot(performanceSnapshot As DRAVOLIOPerformanceSnapshot,
                                              layoutSnapshot As DRAVOLIODiagnosticsDashboardLayoutSnapshot,
                                              virtualizationSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot) As DRAVOLIODiagnosticsDashboardSnapshot

            Return CreateSnapshot(performanceSnapshot, layoutSnapshot, virtualizationSnapshot, Nothing)
        End Function

        Friend Shared Function CreateSnapshot(performanceSnapshot As DRAVOLIOPerformanceSnapshot,
                                              layoutSnapshot As DRAVOLIODiagnosticsDashboardLayoutSnapshot,
                                              virtualizationSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot,
                                              baselineBenchmarkReport As DRAVOLIOPerformanceBaselineBenchmarkReport) As DRAVOLIODiagnosticsDashboardSnapshot
            ' A Nothing performance snapshot is replaced by a live one taken now, so every metric
            ' factory below can read its members without null checks.
            Dim performance = If(performanceSnapshot, DRAVOLIOPerformanceSystem.CreateSnapshot())
            ' Replacing a Nothing layout snapshot with Empty lets LayoutPassMetric and
            ' ElementCountMetric read FactsAvailable and the counts directly.
            Dim layoutFacts = If(layoutSnapshot, DRAVOLIODiagnosticsDashboardLayoutSnapshot.Empty)
            Dim baselineReference = DRAVOLIODiagnosticsDashboardBaselineReference.FromReport(baselineBenchmarkReport)
            Dim metrics As New List(Of DRAVOLIODiagnosticsDashboardMetric)()

            ' Rows are stored in this order, and the snapshot's GetMetric returns the first row of
            ' a kind, so each kind is added exactly once here.
            metrics.Add(RenderTimeMetric(performance))
            metrics.Add(RenderStageMetric(performance))
            metrics.Add(LayoutPassMetric(performance, layoutFacts))
            metrics.Add(ElementCountMetric(layoutFacts))
            metrics.Add(SlowFramesMetric(performance))
            metrics.Add(InvalidationMetric(performance))

            AddVirtualizationMetrics(metrics, performance, virtualizationSnapshot)
            AddBaselineBenchmarkMetrics(metrics, baselineReference)

            Return New DRAVOLIODiagnosticsDashboardSnapshot(metrics.ToArray(), OfficialDashboardName)
        End Function

        ''' <summary>
        ''' The row is available only after at least one completed frame. The warning test is
        ''' inclusive, so a last frame exactly equal to FrameBudget.WarningMs already counts as a
        ''' warning.
        ''' </summary>
        Private Shared Function RenderTimeMetric(performance As DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.RenderTime,
                "Render time",
                performance.LastFrameElapsedMs,
                "ms",
                "PerformanceSystem.Frame",
                performance.FrameCompletions > 0,
                performance.LastFrameElapsedMs >= DRAVOLIOPerformanceSystem.FrameBudget.WarningMs,
                "Last completed frame duration from the official PerformanceSystem snapshot.")
        End Function

        Private Shared Function RenderStageMetric(performance As DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            Dim sourceName = "PerformanceSystem.RenderStage"
            ' A non-blank stage name is appended to the source; for example, a stage named Paint
            ' gives PerformanceSystem.RenderStage:Paint. A blank or Nothing name leaves the plain
            ' source.
            If Not String.IsNullOrWhiteSpace(performance.LastRenderStageName) Then
                sourceName &= ":" & performance.LastRenderStageName
            End If

            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime,
                "Render stage time",
                performance.LastRenderStageElapsedMs,
                "ms",
                sourceName,
                performance.RenderStageSamples > 0,
                performance.LastRenderStageElapsedMs >= DRAVOLIOPerformanceSystem.RenderStageBudget.WarningMs,
                "Last measured render-stage duration from the official PerformanceSystem snapshot.")
        End Function

        Private Shared Function LayoutPassMetric(performance As DRAVOLIOPerformanceSnapshot,
                                                 layoutFacts As DRAVOLIODiagnosticsDashboardLayoutSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            ' Layout-owner facts take precedence over the PerformanceSystem counter. With no facts
            ' and zero consumer layout refreshes, the row still shows 0 but is marked unavailable,
            ' which keeps HasLayoutMetrics false. This row never raises a warning.
            Dim value As Double = If(layoutFacts.FactsAvailable, layoutFacts.LayoutPassCount, performance.ConsumerLayoutRefreshes)
            Dim sourceName = If(layoutFacts.FactsAvailable,
                                "LayoutOwner:" & layoutFacts.OwnerName,
                                "PerformanceSystem.ConsumerLayoutRefreshes")

            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses,
                "Layout passes",
                value,
                "passes",
                sourceName,
                layoutFacts.FactsAvailable OrElse performance.ConsumerLayoutRefreshes > 0,
                False,
                "Read-only layout pass count supplied by the layout owner, with PerformanceSystem layout pressure as fallback only after a recorded layout refresh exists.")
        End Function

        ''' <summary>
        ''' ElementCount is read even when FactsAvailable is false. The row is then unavailable and
        ''' its source lacks the owner-name suffix, so HasElementMetrics depends entirely on
        ''' supplied layout facts.
        ''' </summary>
        Private Shared Function ElementCountMetric(layoutFacts As DRAVOLIODiagnosticsDashboardLayoutSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.ElementCount,
                "Element count",
                layoutFacts.ElementCount,
                "elements",
                If(layoutFacts.FactsAvailable, "LayoutOwner:" & layoutFacts.OwnerName, "LayoutOwner"),
                layoutFacts.FactsAvailable,
                False,
                "Read-only element count supplied by the owning application/layout surface.")
        End Function

        ''' <summary>
        ''' This row is always available, so a snapshot with no frames yet reports 0 slow frames as
        ''' a real value. Any nonzero count flags a warning.
        ''' </summary>
        Private Shared Function SlowFramesMetric(performance As DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.SlowFrames,
                "Slow frames",
                performance.SlowFrames,
                "frames",
                "PerformanceSystem.Frame",
                True,
                performance.SlowFrames > 0,
                "Aggregate slow-frame count from the official PerformanceSystem snapshot.")
        End Function

        ''' <summary>
        ''' This row is always available and never flagged as a warning; it reports raw invalidation
        ''' volume only.
        ''' </summary>
        Private Shared Function InvalidationMetric(performance As DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.InvalidationRequests,
                "Invalidation requests",
                performance.InvalidateRequests,
                "requests",
                "PerformanceSystem.Invalidation",
                True,
                False,
                "Aggregate invalidation pressure from the official PerformanceSystem snapshot.")
        End Function

        Private Shared Sub AddVirtualizationMetrics(metrics As List(Of DRAVOLIODiagnosticsDashboardMetric),
                                                    performance As DRAVOLIOPerformanceSnapshot,
                                                    virtualizationSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot)
            ' A supplied virtualization snapshot takes precedence for item, realized and
            ' measurement counts. Otherwise the last virtualization counts recorded in the
            ' performance snapshot are used.
            Dim hasVirtualizationSnapshot = virtualizationSnapshot IsNot Nothing
            Dim itemCount = If(virtualizationSnapshot IsNot Nothing, virtualizationSnapshot.ItemCount, performance.LastVirtualizationItemCount)
            Dim realizedCount = If(hasVirtualizationSnapshot, virtualizationSnapshot.RealizedCount, performance.LastVirtualizationRealizedCount)
            Dim measurementCount = If(hasVirtualizationSnapshot, virtualizationSnapshot.MeasurementCount, performance.LastVirtualizationMeasurementCount)
            Dim sourceName = If(hasVirtualizationSnapshot,
                                "VirtualizationSystem.DiagnosticsSnapshot",
                                "PerformanceSystem.VirtualizationSnapshot")
            ' Rows count as available when a virtualization snapshot was passed or the performance
            ' system has seen at least one plan update. Fallback counts without any plan update
            ' are shown but marked unavailable.
            Dim hasVirtualizationSignal = hasVirtualizationSnapshot OrElse
                                          performance.VirtualizationPlanUpdates > 0
            ' The ratio stays 0 when there are no items, which avoids division by zero, and a
            ' negative realized count is clamped to 0. For example, 40 realized of 100 items gives
            ' 0.4.
            Dim ratio As Double = 0.0
            If itemCount > 0 Then
                ratio = CDbl(Math.Max(0, realizedCount)) / CDbl(itemCount)
            End If

            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount,
                "Virtualized items",
                itemCount,
                "items",
                sourceName,
                hasVirtualizationSignal,
                False,
                "Total virtualized item count from VirtualizationSystem or the PerformanceSystem virtualization snapshot."))

            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedRealizedCount,
                "Realized items",
                realizedCount,
                "items",
                sourceName,
                hasVirtualizationSignal,
                False,
                "Currently realized item count from VirtualizationSystem or the PerformanceSystem virtualization snapshot."))

            ' This row needs items as well as a signal to be available. The warning threshold is
            ' strict, so 40 of 100 (0.4) warns while 35 of 100 (0.35) does not.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationRealizationRatio,
                "Realization ratio",
                ratio,
                "ratio",
                sourceName,
                hasVirtualizationSignal AndAlso itemCount > 0,
                itemCount > 0 AndAlso ratio > 0.35,
                "Realized item count divided by total virtualized item count; high ratios can flag virtualization pressure."))

            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationMeasurementCount,
                "Virtualization measurements",
                measurementCount,
                "measurements",
                sourceName,
                hasVirtualizationSignal,
                False,
                "Measurement cache size/revision pressure exposed as a read-only dashboard row."))

            ' Hits plus misses always come from the performance snapshot, even when a
            ' virtualization snapshot was supplied. The row is always available, regardless of any
            ' virtualization signal.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationMeasurementCacheRequests,
                "Virtualization measurement cache requests",
                performance.VirtualizationMeasurementCacheHits + performance.VirtualizationMeasurementCacheMisses,
                "requests",
                "PerformanceSystem.VirtualizationMeasurementCache",
                True,
                False,
                "Read-only virtualization measurement cache request pressure from PerformanceSystem."))
        End Sub

        Private Shared Sub AddBaselineBenchmarkMetrics(metrics As List(Of DRAVOLIODiagnosticsDashboardMetric),
                                                       baselineReference As DRAVOLIODiagnosticsDashboardBaselineReference)
            ' A Nothing reference falls back to Unavailable, so the five baseline rows are always
            ' added and share one availability flag. That makes HasBaselineBenchmarkMetrics
            ' effectively all-or-nothing.
            Dim baseline = If(baselineReference, DRAVOLIODiagnosticsDashboardBaselineReference.Unavailable)
            Dim sourceName = If(baseline.IsAvailable,
                                "PerformanceSystem.BaselinePerformanceBenchmarks:" & baseline.BaselineId,
                                "PerformanceSystem.BaselinePerformanceBenchmarks")
            ' Readiness is encoded as 1.0 or 0.0 so it can be passed as the row's numeric value
            ' like the other counts.
            Dim readinessValue = If(baseline.ReadyForRegressionComparison, 1.0, 0.0)

            ' The warning comes from the report's own regression-risk flag, not from the readiness
            ' value.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadiness,
                "Baseline benchmark readiness",
                readinessValue,
                "ready",
                sourceName,
                baseline.IsAvailable,
                baseline.HasRegressionRiskWarning,
                "Read-only readiness flag from the already-built Baseline Performance Benchmarks report."))

            ' Warns only when a report exists but lacks the required benchmark coverage; an
            ' unavailable baseline never warns here.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkEntryCount,
                "Baseline benchmark entries",
                baseline.EntryCount,
                "entries",
                sourceName,
                baseline.IsAvailable,
                baseline.IsAvailable AndAlso Not baseline.HasRequiredCoverage,
                "Number of official baseline benchmark rows available for dashboard context."))

            ' Warns when fewer rows are ready than the report requires, for example 3 ready of 5
            ' required; an equal or larger number of ready rows does not warn.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadyEntryCount,
                "Baseline benchmark ready entries",
                baseline.ReadyEntryCount,
                "entries",
                sourceName,
                baseline.IsAvailable,
                baseline.IsAvailable AndAlso baseline.ReadyEntryCount < baseline.RequiredBenchmarkCount,
                "Number of baseline benchmark rows ready for future regression comparison."))

            ' Any nonzero warning-row count flags this row, independent of the readiness value.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkWarningCount,
                "Baseline benchmark warnings",
                baseline.WarningCount,
                "warnings",
                sourceName,
                baseline.IsAvailable,
                baseline.WarningCount > 0,
                "Warning rows from the PerformanceSystem-owned baseline benchmark report."))

            ' Any failed benchmark row flags this row; failures do not change availability.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkFailedCount,
                "Baseline benchmark failures",
                baseline.FailedCount,
                "failures",
                sourceName,
                baseline.IsAvailable,
                baseline.FailedCount > 0,
                "Failed rows from the PerformanceSystem-owned baseline benchmark report."))
        End Sub

    End Class
End Namespace
