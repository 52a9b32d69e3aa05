Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' Judges professional readiness from one benchmark run and the consumer catalog: every
    ''' benchmark must pass its bounded-realization proof, one must reach 100,000 items, and every
    ''' consumer binding must be valid and keep scroll, layout and selection ownership.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationProfessionalReadinessGate

        ''' <summary>
        ''' Each code names one rule; a report may carry the same code several times, once per
        ''' failing benchmark or consumer binding.
        ''' </summary>
        Friend Const MissingBenchmarksCode As String = "DRAVOLIOVirtualizationProfessionalReadiness.MissingBenchmarks"
        Friend Const FailedBenchmarkCode As String = "DRAVOLIOVirtualizationProfessionalReadiness.FailedBenchmark"
        Friend Const InsufficientScaleCode As String = "DRAVOLIOVirtualizationProfessionalReadiness.InsufficientScale"
        Friend Const MissingConsumersCode As String = "DRAVOLIOVirtualizationProfessionalReadiness.MissingConsumers"
        Friend Const InvalidConsumerCode As String = "DRAVOLIOVirtualizationProfessionalReadiness.InvalidConsumer"
        ''' <summary>
        ''' Compared only with the item count of the largest benchmarked scenario, so one run at
        ''' 100,000 items or more satisfies the scale rule.
        ''' </summary>
        Friend Const RequiredLogicalItemCount As Integer = 100000

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The report carries the largest benchmarked scenario (item count, extent, overscan,
        ''' strategy) and one finding per broken rule.
        ''' </summary>
        Friend Shared Function Evaluate(results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult), consumers As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding)) As DRAVOLIOVirtualizationReadinessReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            ' Null results and results without a scenario are dropped first, so a sequence holding
            ' only such entries reports MissingBenchmarks just like an empty or null one.
            Dim items As DRAVOLIOVirtualizationBenchmarkResult() = If(results, Array.Empty(Of DRAVOLIOVirtualizationBenchmarkResult)()).Where(Function(result) result IsNot Nothing AndAlso result.Scenario IsNot Nothing).ToArray()
            Dim largest As DRAVOLIOVirtualizationBenchmarkScenario = Nothing

            If items.Length = 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingBenchmarksCode, "No virtualization benchmark result was supplied.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
            For Each result As DRAVOLIOVirtualizationBenchmarkResult In items
                ' The strict comparison keeps the first of several scenarios with the same largest
                ' item count.
                If largest Is Nothing OrElse result.Scenario.ItemCount > largest.ItemCount Then largest = result.Scenario
                ' Passed is taken as the benchmark's own verdict; each failure adds its own
                ' finding naming the scenario id.
                If Not result.Passed Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(FailedBenchmarkCode, "Virtualization benchmark did not prove bounded realization: " & result.Scenario.Id, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next
            ' Skipped when no benchmark survived, so an empty run yields MissingBenchmarks but not
            ' InsufficientScale; a largest scenario of 50,000 items adds this finding.
            If largest IsNot Nothing AndAlso largest.ItemCount < RequiredLogicalItemCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InsufficientScaleCode, "No virtualization benchmark reached " & RequiredLogicalItemCount.ToString(Globalization.CultureInfo.InvariantCulture) & " logical items.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Null bindings are dropped; the consumer checks run whether or not benchmarks were
            ' found, so one report lists both kinds of findings.
            Dim bindings As DRAVOLIOVirtualizationConsumerBinding() = If(consumers, Array.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()).Where(Function(binding) binding IsNot Nothing).ToArray()
            If bindings.Length = 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingConsumersCode, "The virtualization consumer catalog is empty.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
            For Each binding As DRAVOLIOVirtualizationConsumerBinding In bindings
                ' OrElse stops at the first broken rule, so a binding gets one finding however
                ' many rules it breaks.
                If Not binding.IsStructurallyValid OrElse
                   Not binding.ScrollRemainsConsumerOwned OrElse
                   Not binding.LayoutRemainsConsumerOwned OrElse
                   Not binding.SelectionRemainsConsumerOwned Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidConsumerCode, "Virtualization consumer binding is invalid or leaks ownership: " & binding.Id, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            ' With no benchmark the report carries zero count, extent and overscan and leaves the
            ' extent strategy to the report's own default.
            If largest Is Nothing Then
                Return New DRAVOLIOVirtualizationReadinessReport(0, 0.0F, 0, findings)
            End If
            ' Every finding added above has Error severity.
            Return New DRAVOLIOVirtualizationReadinessReport(largest.ItemCount, largest.EstimatedItemExtentPx, largest.OverscanItemCount, findings, largest.ExtentStrategy)
        End Function

    End Class

End Namespace
