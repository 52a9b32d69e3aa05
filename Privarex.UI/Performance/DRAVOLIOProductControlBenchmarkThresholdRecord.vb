' Holds one row of benchmark limits for a product-control kind and judges a measured
' DRAVOLIOProductControlRuntimeBenchmarkRecord against it. The constructor normalizes the inputs,
' and IsStructurallyValid decides whether the row itself is usable. Evaluate runs a fixed sequence
' of checks and returns a DRAVOLIOProductControlBenchmarkThresholdEvaluation with the first status
' that applies, this row, the benchmark and a message. SafeAbsolute lets the memory comparison
' accept a negative delta of any size.
Namespace Performance
''' <summary>
''' Performance: Defines conservative commercial baseline thresholds for product-control runtime proof.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlBenchmarkThresholdRecord
    ''' <summary>
    ''' Strings are trimmed, with Nothing turned into an empty string, so later Length checks cannot
    ''' hit a null. Iterations are clamped to at least 1 and the other limits to at least 0.
    ''' Clamping does not make a row valid: a negative average limit becomes 0 and then fails
    ''' IsStructurallyValid.
    ''' </summary>
    Friend Sub New(ByVal kind As DRAVOLIOProductControlRuntimeBenchmarkKind,
                   ByVal componentId As String,
                   ByVal displayName As String,
                   ByVal minimumMeasuredIterations As Integer,
                   ByVal maximumAverageElapsedMilliseconds As Double,
                   ByVal maximumSingleElapsedMilliseconds As Double,
                   ByVal maximumAbsoluteManagedMemoryDeltaBytes As Long,
                   ByVal baselineLabel As String)
        _Kind = kind
        _ComponentId = If(componentId, String.Empty).Trim()
        _DisplayName = If(displayName, String.Empty).Trim()
        _MinimumMeasuredIterations = Math.Max(1, minimumMeasuredIterations)
        _MaximumAverageElapsedMilliseconds = Math.Max(0R, maximumAverageElapsedMilliseconds)
        _MaximumSingleElapsedMilliseconds = Math.Max(0R, maximumSingleElapsedMilliseconds)
        _MaximumAbsoluteManagedMemoryDeltaBytes = Math.Max(0L, maximumAbsoluteManagedMemoryDeltaBytes)
        _BaselineLabel = If(baselineLabel, String.Empty).Trim()
    End Sub

    Friend ReadOnly Property Kind As DRAVOLIOProductControlRuntimeBenchmarkKind

    Friend ReadOnly Property ComponentId As String

    Friend ReadOnly Property DisplayName As String

    Friend ReadOnly Property MinimumMeasuredIterations As Integer

    Friend ReadOnly Property MaximumAverageElapsedMilliseconds As Double

    Friend ReadOnly Property MaximumSingleElapsedMilliseconds As Double

    Friend ReadOnly Property MaximumAbsoluteManagedMemoryDeltaBytes As Long

    Friend ReadOnly Property BaselineLabel As String

    ''' <summary>
    ''' A row is usable only when its kind is known, all three strings are non-empty after trimming,
    ''' the average and memory limits are strictly positive, and the single-run limit is not below
    ''' the average limit. For example, an average limit of 10 ms with a single-run limit of 8 ms is
    ''' rejected.
    ''' </summary>
    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            Return Kind <> DRAVOLIOProductControlRuntimeBenchmarkKind.Unknown AndAlso
                   ComponentId.Length > 0 AndAlso
                   DisplayName.Length > 0 AndAlso
                   MinimumMeasuredIterations > 0 AndAlso
                   MaximumAverageElapsedMilliseconds > 0R AndAlso
                   MaximumSingleElapsedMilliseconds >= MaximumAverageElapsedMilliseconds AndAlso
                   MaximumAbsoluteManagedMemoryDeltaBytes > 0L AndAlso
                   BaselineLabel.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' The first failing check decides the status, so a result that is too slow on average and also
    ''' too large in memory reports only AverageElapsedExceeded. Row validity is checked before the
    ''' benchmark, so an invalid row yields InvalidThreshold even when the benchmark is Nothing.
    ''' </summary>
    Friend Function Evaluate(ByVal benchmark As DRAVOLIOProductControlRuntimeBenchmarkRecord) As DRAVOLIOProductControlBenchmarkThresholdEvaluation
        If Not IsStructurallyValid Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     benchmark,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.InvalidThreshold,
                                                                     "Benchmark threshold policy row is structurally invalid.")
        End If

        If benchmark Is Nothing Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     Nothing,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.MissingBenchmark,
                                                                     "Benchmark result is missing for the threshold policy row.")
        End If

        ' A benchmark that failed or is not structurally valid is never compared against limits,
        ' because the runner leaves zero timings after an aborted run.
        If Not benchmark.Passed OrElse Not benchmark.ReadyForCommercialEvidence Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     benchmark,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.MeasurementFailed,
                                                                     "Benchmark proof path failed before threshold comparison.")
        End If

        If benchmark.MeasuredIterations < MinimumMeasuredIterations Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     benchmark,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.IterationCountTooLow,
                                                                     "Benchmark measured iteration count is below the baseline capture policy.")
        End If

        ' Uses strict greater-than on the derived average, so a value equal to the limit passes.
        ' For example, 30 ms over 3 iterations gives 10 ms, which passes a 10 ms limit.
        If benchmark.AverageElapsedMilliseconds > MaximumAverageElapsedMilliseconds Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     benchmark,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.AverageElapsedExceeded,
                                                                     "Benchmark average elapsed time exceeded the internal baseline guardrail.")
        End If

        ' Uses the slowest single measured iteration, so one outlier fails the row even when the
        ' average is inside its limit.
        If benchmark.MaximumElapsedMilliseconds > MaximumSingleElapsedMilliseconds Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     benchmark,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.MaximumElapsedExceeded,
                                                                     "Benchmark maximum single-run elapsed time exceeded the internal baseline guardrail.")
        End If

        ' The delta can be negative, so its magnitude is compared; -4096 bytes is treated like
        ' +4096.
        If SafeAbsolute(benchmark.TotalManagedMemoryDeltaBytes) > MaximumAbsoluteManagedMemoryDeltaBytes Then
            Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                     benchmark,
                                                                     DRAVOLIOProductControlBenchmarkBaselineStatus.MemoryDeltaExceeded,
                                                                     "Benchmark managed-memory delta exceeded the internal baseline guardrail.")
        End If

        Return New DRAVOLIOProductControlBenchmarkThresholdEvaluation(Me,
                                                                 benchmark,
                                                                 DRAVOLIOProductControlBenchmarkBaselineStatus.Passed,
                                                                 "Benchmark result is inside the internal baseline threshold policy.")
    End Function

    ''' <summary>
    ''' Math.Abs throws an OverflowException for Long.MinValue because its positive counterpart does
    ''' not fit in a Long. That one value is mapped to Long.MaxValue instead, which exceeds every
    ''' memory limit below Long.MaxValue.
    ''' </summary>
    Private Shared Function SafeAbsolute(ByVal value As Long) As Long
        If value = Long.MinValue Then
            Return Long.MaxValue
        End If
        Return Math.Abs(value)
    End Function
End Class
End Namespace
