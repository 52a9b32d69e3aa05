' Times each benchmark scenario against its own new virtualized items controller and pairs the
' elapsed time with that controller's diagnostics. Run skips null and invalid scenarios and hands
' each remaining one to RunScenario. RunScenario updates the controller at offset zero, builds a
' start-aligned scroll request for the target index, updates again at the request's offset, then
' records a measured extent for every realized index. Summarize passes the results to the summary
' type, and RunDefault runs the built-in scenario list.
Option Strict On
Option Explicit On

Imports System.Diagnostics

Namespace Virtualization

    ''' <summary>
    ''' Runs the virtualization benchmark scenarios on real virtualized items controllers: plan
    ''' the first viewport, scroll to the target index, plan again, and record measured extents for
    ''' the realized items. Each result records speed and the bounded-realization facts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkSuite

        Private Sub New()
        End Sub

        ''' <summary>Seven scenarios from 10,000 to 100,000 items covering every extent strategy.</summary>
        Friend Shared Function CreateDefaultScenarios() As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkScenario)
            ' The first three and the last scenario use the shorter constructor form, so their
            ' overscan and extent strategy come from that form; the others set both explicitly.
            Return New DRAVOLIOVirtualizationBenchmarkScenario() {
                New DRAVOLIOVirtualizationBenchmarkScenario("linear-100k-top", 100000, 24.0F, 600.0F, 0),
                New DRAVOLIOVirtualizationBenchmarkScenario("linear-100k-middle", 100000, 24.0F, 600.0F, 50000),
                New DRAVOLIOVirtualizationBenchmarkScenario("linear-100k-end", 100000, 24.0F, 600.0F, 99999),
                New DRAVOLIOVirtualizationBenchmarkScenario("fixed-extent-100k-jump", 100000, 32.0F, 720.0F, 75000, 2, DRAVOLIOVirtualizationExtentStrategy.EstimatedFixedExtent),
                New DRAVOLIOVirtualizationBenchmarkScenario("tree-projection-100k", 100000, 28.0F, 560.0F, 42000, 2, DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection),
                New DRAVOLIOVirtualizationBenchmarkScenario("tile-rows-25k", 25000, 120.0F, 720.0F, 12345, 1, DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells),
                New DRAVOLIOVirtualizationBenchmarkScenario("popup-list-10k", 10000, 32.0F, 320.0F, 9000)
            }
        End Function

        Friend Shared Function RunDefault() As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)
            Return Run(CreateDefaultScenarios())
        End Function

        Friend Shared Function Run(scenarios As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkScenario)) As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)
            Dim results As New List(Of DRAVOLIOVirtualizationBenchmarkResult)()
            ' A missing sequence gives an empty list, never Nothing.
            If scenarios Is Nothing Then Return results
            For Each scenario As DRAVOLIOVirtualizationBenchmarkScenario In scenarios
                ' Invalid scenarios are dropped without a result, so the list can be shorter than
                ' the input.
                If scenario IsNot Nothing AndAlso scenario.IsValid Then results.Add(RunScenario(scenario))
            Next
            Return results
        End Function

        ''' <summary>
        ''' Summarizes the results. A missing list summarizes as empty, which is not ready.
        ''' </summary>
        Friend Shared Function Summarize(results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult)) As DRAVOLIOVirtualizationBenchmarkSummary
            Return New DRAVOLIOVirtualizationBenchmarkSummary(results)
        End Function

        Private Shared Function RunScenario(scenario As DRAVOLIOVirtualizationBenchmarkScenario) As DRAVOLIOVirtualizationBenchmarkResult
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Dim controller As New DRAVOLIOVirtualizedItemsController(
                New DRAVOLIOVirtualizationOptions(scenario.ItemCount, scenario.EstimatedItemExtentPx, scenario.OverscanItemCount, DRAVOLIOVirtualizationAxis.Vertical, scenario.ExtentStrategy))
            Dim viewport As New DRAVOLIOVirtualizationViewport(0.0F, scenario.ViewportExtentPx)
            ' The first plan at offset zero is the state the scroll request is computed from.
            controller.Update(viewport)
            Dim request As DRAVOLIOVirtualizationScrollRequest = controller.CreateScrollToIndexRequest(scenario.TargetIndex, viewport, DRAVOLIOVirtualizationAlignment.Start)
            ' The second update moves the viewport to the request's target offset, keeping the
            ' scenario's viewport extent.
            Dim plan As DRAVOLIOVirtualizationRealizationPlan = controller.Update(New DRAVOLIOVirtualizationViewport(request.TargetOffsetPx, scenario.ViewportExtentPx))
            ' With no plan or an empty range nothing is recorded, so the measurement figures show
            ' only what the two updates produced.
            If plan IsNot Nothing AndAlso Not plan.Range.IsEmpty Then
                For index As Integer = plan.Range.FirstIndex To plan.Range.LastIndex
                    ' The recorded value is the scenario's own estimate, so this step times the
                    ' recording path rather than a change in item size.
                    controller.RecordMeasuredExtent(index, scenario.EstimatedItemExtentPx)
                Next
            End If
            ' The stopwatch covers both updates, the scroll request and the recording, but not the
            ' diagnostics read or the result construction.
            watch.Stop()

            Dim diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot = controller.DiagnosticsSnapshot
            ' The two flags check that the request kept the target index and that the final
            ' realized range contains it; a missing plan counts zero realized items.
            Return New DRAVOLIOVirtualizationBenchmarkResult(
                scenario,
                If(plan Is Nothing, 0, plan.RealizedCount),
                diagnostics.MeasurementCount,
                diagnostics.MeasurementRevision,
                watch.Elapsed.Ticks,
                request IsNot Nothing AndAlso request.Index = scenario.TargetIndex,
                plan IsNot Nothing AndAlso plan.Range.Contains(scenario.TargetIndex),
                diagnostics)
        End Function

    End Class

End Namespace
