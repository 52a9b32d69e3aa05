Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' Baseline benchmark comparison: one regression status per baseline benchmark kind. An entry
    ''' within tolerance is ready; the report is ready for regression comparison when every kind
    ''' is covered and ready.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceBaselineBenchmarkReport

        ''' <summary>
        ''' Keyed by benchmark kind, so each kind appears at most once and EntryCount is the number
        ''' of distinct kinds.
        ''' </summary>
        Private ReadOnly _entries As New Dictionary(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineRegressionStatus)()

        ''' <summary>A kind listed twice keeps its last status.</summary>
        Friend Sub New(baselineId As String, entries As IEnumerable(Of KeyValuePair(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineRegressionStatus)))
            ' Nothing becomes an empty string, then the value is trimmed.
            Me.BaselineId = If(baselineId, String.Empty).Trim()
            If entries IsNot Nothing Then
                For Each entry As KeyValuePair(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineRegressionStatus) In entries
                    ' Assigning through the indexer overwrites an existing key, where Add would
                    ' throw on a duplicate kind.
                    _entries(entry.Key) = entry.Value
                Next
            End If
        End Sub

        Friend ReadOnly Property BaselineId As String

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        Friend ReadOnly Property RequiredBenchmarkCount As Integer
            Get
                ' Read from the enum through reflection at each call, so adding a kind to the enum
                ' raises the requirement with no change here.
                Return [Enum].GetValues(GetType(DRAVOLIOPerformanceBaselineBenchmarkKind)).Length
            End Get
        End Property

        Friend ReadOnly Property ReadyEntryCount As Integer
            Get
                Return CountStatus(DRAVOLIOPerformanceBaselineRegressionStatus.WithinTolerance)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountStatus(DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression)
            End Get
        End Property

        Friend ReadOnly Property FailedCount As Integer
            Get
                Return CountStatus(DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression)
            End Get
        End Property

        Friend ReadOnly Property HasRequiredCoverage As Boolean
            Get
                For Each kind As DRAVOLIOPerformanceBaselineBenchmarkKind In [Enum].GetValues(GetType(DRAVOLIOPerformanceBaselineBenchmarkKind))
                    ' Returns False as soon as any declared kind has no entry.
                    If Not _entries.ContainsKey(kind) Then Return False
                Next
                Return True
            End Get
        End Property

        Friend ReadOnly Property ReadyForRegressionComparison As Boolean
            Get
                ' Both checks are needed. With full coverage, 4 kinds of which 3 are within
                ' tolerance and 1 is a warning give 3 ≠ 4, so the result is False. Without the
                ' coverage check, three declared kinds plus one key cast from an undefined value,
                ' all within tolerance, would reach 4 and pass.
                Return HasRequiredCoverage AndAlso ReadyEntryCount = RequiredBenchmarkCount
            End Get
        End Property

        Private Function CountStatus(status As DRAVOLIOPerformanceBaselineRegressionStatus) As Integer
            Dim count As Integer = 0
            ' Scans all stored values, including entries whose keys are not declared enum members.
            For Each value As DRAVOLIOPerformanceBaselineRegressionStatus In _entries.Values
                If value = status Then count += 1
            Next
            Return count
        End Function

    End Class

End Namespace
