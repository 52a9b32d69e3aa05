' Holds the figures from one benchmark run of a product-control proof operation and derives the
' average time, along with the checks that the report and threshold code rely on. The derived
' properties build on each other: HasMeasuredNumericValues feeds IsStructurallyValid, which in
' turn feeds ReadyForCommercialEvidence.
Namespace Performance
''' <summary>
''' Performance: Stores one real product-control runtime benchmark result.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlRuntimeBenchmarkRecord
    ''' <summary>
    ''' Strings are trimmed, with Nothing becoming empty. Counts and times are clamped to zero or
    ''' more, while the memory delta is stored as given because it can be negative.
    ''' </summary>
    Friend Sub New(ByVal kind As DRAVOLIOProductControlRuntimeBenchmarkKind,
                   ByVal componentId As String,
                   ByVal displayName As String,
                   ByVal operationName As String,
                   ByVal warmupIterations As Integer,
                   ByVal measuredIterations As Integer,
                   ByVal totalElapsedMilliseconds As Double,
                   ByVal minimumElapsedMilliseconds As Double,
                   ByVal maximumElapsedMilliseconds As Double,
                   ByVal totalManagedMemoryDeltaBytes As Long,
                   ByVal passed As Boolean,
                   ByVal message As String)
        _Kind = kind
        _ComponentId = If(componentId, String.Empty).Trim()
        _DisplayName = If(displayName, String.Empty).Trim()
        _OperationName = If(operationName, String.Empty).Trim()
        _WarmupIterations = Math.Max(0, warmupIterations)
        _MeasuredIterations = Math.Max(0, measuredIterations)
        _TotalElapsedMilliseconds = Math.Max(0R, totalElapsedMilliseconds)
        _MinimumElapsedMilliseconds = Math.Max(0R, minimumElapsedMilliseconds)
        _MaximumElapsedMilliseconds = Math.Max(0R, maximumElapsedMilliseconds)
        _TotalManagedMemoryDeltaBytes = totalManagedMemoryDeltaBytes
        _Passed = passed
        _Message = If(message, String.Empty).Trim()
    End Sub

    Friend ReadOnly Property Kind As DRAVOLIOProductControlRuntimeBenchmarkKind

    Friend ReadOnly Property ComponentId As String

    Friend ReadOnly Property DisplayName As String

    Friend ReadOnly Property OperationName As String

    Friend ReadOnly Property WarmupIterations As Integer

    Friend ReadOnly Property MeasuredIterations As Integer

    Friend ReadOnly Property TotalElapsedMilliseconds As Double

    Friend ReadOnly Property MinimumElapsedMilliseconds As Double

    Friend ReadOnly Property MaximumElapsedMilliseconds As Double

    Friend ReadOnly Property TotalManagedMemoryDeltaBytes As Long

    Friend ReadOnly Property Passed As Boolean

    Friend ReadOnly Property Message As String

    ''' <summary>
    ''' Divides total time by the measured iteration count and returns 0 when the count is 0,
    ''' instead of dividing by zero. For example, 5.5 ms over 2 iterations gives 2.75 ms.
    ''' </summary>
    Friend ReadOnly Property AverageElapsedMilliseconds As Double
        Get
            If MeasuredIterations <= 0 Then Return 0R
            Return TotalElapsedMilliseconds / MeasuredIterations
        End Get
    End Property

    ''' <summary>
    ''' Requires at least one measured iteration and a maximum not below the minimum. A record from
    ''' an aborted run, with all times 0 and a positive iteration count, still passes this check.
    ''' </summary>
    Friend ReadOnly Property HasMeasuredNumericValues As Boolean
        Get
            Return MeasuredIterations > 0 AndAlso
                   TotalElapsedMilliseconds >= 0R AndAlso
                   MinimumElapsedMilliseconds >= 0R AndAlso
                   MaximumElapsedMilliseconds >= 0R AndAlso
                   MaximumElapsedMilliseconds >= MinimumElapsedMilliseconds AndAlso
                   AverageElapsedMilliseconds >= 0R
        End Get
    End Property

    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            Return Kind <> DRAVOLIOProductControlRuntimeBenchmarkKind.Unknown AndAlso
                   Not String.IsNullOrWhiteSpace(ComponentId) AndAlso
                   Not String.IsNullOrWhiteSpace(DisplayName) AndAlso
                   Not String.IsNullOrWhiteSpace(OperationName) AndAlso
                   HasMeasuredNumericValues
        End Get
    End Property

    ''' <summary>
    ''' Combines structural validity with the Passed flag. The report counts records by this
    ''' property, and Evaluate refuses to compare records for which it is false.
    ''' </summary>
    Friend ReadOnly Property ReadyForCommercialEvidence As Boolean
        Get
            Return IsStructurallyValid AndAlso Passed
        End Get
    End Property
End Class
End Namespace
