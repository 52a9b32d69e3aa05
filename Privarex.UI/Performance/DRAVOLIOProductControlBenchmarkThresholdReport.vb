' Compares product-control runtime benchmark results with the committed threshold manifest and
' gathers the outcome into a report. The policy entry point walks every threshold, looks up the
' benchmark of the same kind, and lets the threshold produce an evaluation. It then adds a
' MissingThreshold evaluation for each benchmark whose kind the manifest does not cover. The
' report constructor counts passes and failures once. Its readiness check requires the expected
' count of eight, ready inputs on both sides, a non-empty policy id and no failures.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace Performance
''' <summary>
''' Deterministic evaluation of runtime benchmark results against committed thresholds.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlBenchmarkThresholdEvaluation
    Friend Sub New(threshold As DRAVOLIOProductControlBenchmarkThresholdRecord,
                   benchmark As DRAVOLIOProductControlRuntimeBenchmarkRecord,
                   status As DRAVOLIOProductControlBenchmarkBaselineStatus,
                   message As String)
        ' Either the threshold or the benchmark may be Nothing, as in the MissingThreshold rows
        ' the policy builds without a threshold. Only the message is normalized.
        Me.Threshold = threshold
        Me.Benchmark = benchmark
        Me.Status = status
        Me.Message = If(message, String.Empty).Trim()
    End Sub

    Friend ReadOnly Property Threshold As DRAVOLIOProductControlBenchmarkThresholdRecord
    Friend ReadOnly Property Benchmark As DRAVOLIOProductControlRuntimeBenchmarkRecord
    Friend ReadOnly Property Status As DRAVOLIOProductControlBenchmarkBaselineStatus
    Friend ReadOnly Property Message As String

    Friend ReadOnly Property Kind As DRAVOLIOProductControlRuntimeBenchmarkKind
        Get
            ' The threshold wins when both are present. A MissingThreshold row therefore takes its
            ' kind from the benchmark, and a row with neither reports Unknown.
            If Threshold IsNot Nothing Then Return Threshold.Kind
            If Benchmark IsNot Nothing Then Return Benchmark.Kind
            Return DRAVOLIOProductControlRuntimeBenchmarkKind.Unknown
        End Get
    End Property

    Friend ReadOnly Property ComponentId As String
        Get
            If Threshold IsNot Nothing Then Return Threshold.ComponentId
            If Benchmark IsNot Nothing Then Return Benchmark.ComponentId
            Return String.Empty
        End Get
    End Property

    Friend ReadOnly Property DisplayName As String
        Get
            If Threshold IsNot Nothing Then Return Threshold.DisplayName
            If Benchmark IsNot Nothing Then Return Benchmark.DisplayName
            Return String.Empty
        End Get
    End Property

    Friend ReadOnly Property Passed As Boolean
        Get
            ' A Passed status is not trusted by itself: both records must be present, the
            ' threshold must be structurally valid and the benchmark must be ready. Because of
            ' this, a MissingThreshold row always counts as failing.
            Return Status = DRAVOLIOProductControlBenchmarkBaselineStatus.Passed AndAlso
                Threshold IsNot Nothing AndAlso
                Benchmark IsNot Nothing AndAlso
                Threshold.IsStructurallyValid AndAlso
                Benchmark.ReadyForCommercialEvidence
        End Get
    End Property
End Class

''' <summary>
''' Complete threshold evaluation result for the committed product control benchmark policy.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlBenchmarkThresholdReport
    ''' <summary>
    ''' Kept separately from the manifest's constant of the same name, and the two must agree. A
    ''' ready manifest produces exactly that many threshold rows, and any unmatched benchmark adds a
    ''' further row.
    ''' </summary>
    Private Const ExpectedProductControlBenchmarkCount As Integer = 8

    Private ReadOnly _evaluations As IReadOnlyList(Of DRAVOLIOProductControlBenchmarkThresholdEvaluation)

    Friend Sub New(evaluations As IEnumerable(Of DRAVOLIOProductControlBenchmarkThresholdEvaluation),
                   thresholdManifest As DRAVOLIOProductControlBenchmarkThresholdManifest,
                   benchmarkReport As DRAVOLIOProductControlRuntimeBenchmarkReport,
                   policyId As String)
        ' Null evaluations are dropped before counting, so each stored evaluation is either
        ' passing or failing, and PassingCount plus FailingCount always equals Count.
        Dim normalized As New List(Of DRAVOLIOProductControlBenchmarkThresholdEvaluation)()
        If evaluations IsNot Nothing Then
            For Each evaluation In evaluations
                If evaluation IsNot Nothing Then normalized.Add(evaluation)
            Next
        End If
        _evaluations = New ReadOnlyCollection(Of DRAVOLIOProductControlBenchmarkThresholdEvaluation)(normalized.ToArray())
        Me.ThresholdManifest = thresholdManifest
        Me.BenchmarkReport = benchmarkReport
        Me.PolicyId = If(policyId, String.Empty).Trim()

        ' Passed is read once per evaluation here, and the totals are stored rather than
        ' recomputed on each access.
        Dim passing As Integer = 0
        Dim failing As Integer = 0
        For Each evaluation In _evaluations
            If evaluation.Passed Then
                passing += 1
            Else
                failing += 1
            End If
        Next
        PassingCount = passing
        FailingCount = failing
    End Sub

    Friend ReadOnly Property Evaluations As IReadOnlyList(Of DRAVOLIOProductControlBenchmarkThresholdEvaluation)
        Get
            Return _evaluations
        End Get
    End Property

    Friend ReadOnly Property ThresholdManifest As DRAVOLIOProductControlBenchmarkThresholdManifest
    Friend ReadOnly Property BenchmarkReport As DRAVOLIOProductControlRuntimeBenchmarkReport
    Friend ReadOnly Property PolicyId As String
    Friend ReadOnly Property PassingCount As Integer
    Friend ReadOnly Property FailingCount As Integer

    Friend ReadOnly Property Count As Integer
        Get
            Return _evaluations.Count
        End Get
    End Property

    Friend ReadOnly Property ExpectedBenchmarkCount As Integer
        Get
            Return ExpectedProductControlBenchmarkCount
        End Get
    End Property

    Friend ReadOnly Property HasExpectedCoverage As Boolean
        Get
            ' Example: a default manifest of eight thresholds plus one benchmark whose kind has no
            ' threshold gives nine evaluations. Coverage then fails here even before the failing
            ' ninth row is considered.
            Return Count = ExpectedProductControlBenchmarkCount AndAlso
                ThresholdManifest IsNot Nothing AndAlso ThresholdManifest.ReadyForCommercialEvidence AndAlso
                BenchmarkReport IsNot Nothing AndAlso BenchmarkReport.ReadyForCommercialEvidence
        End Get
    End Property

    Friend ReadOnly Property ReadyForCommercialEvidence As Boolean
        Get
            ' Every evaluation must pass. An empty PolicyId, as when the caller passes an empty
            ' string, blocks readiness even when every benchmark passes.
            Return PolicyId.Length > 0 AndAlso HasExpectedCoverage AndAlso PassingCount = Count AndAlso FailingCount = 0
        End Get
    End Property

    Friend Function FindByKind(kind As DRAVOLIOProductControlRuntimeBenchmarkKind) As DRAVOLIOProductControlBenchmarkThresholdEvaluation
        For Each evaluation In _evaluations
            ' Returns the first evaluation whose kind matches. For MissingThreshold rows the kind
            ' comes from the benchmark.
            If evaluation IsNot Nothing AndAlso evaluation.Kind = kind Then Return evaluation
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' Entry point for the CompactPreview baseline benchmark threshold policy.
''' </summary>
Friend NotInheritable Class DRAVOLIOProductControlBenchmarkBaselineThresholdPolicy
    Friend Const OfficialPolicyId As String = "product-controls-benchmark-baseline-threshold-policy-v1"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Pairs the default benchmark run with the default manifest under the official policy id.
    ''' </summary>
    Friend Shared Function EvaluateDefault() As DRAVOLIOProductControlBenchmarkThresholdReport
        Return Evaluate(
            DRAVOLIOProductControlRuntimeBenchmarkRunner.RunDefault(),
            DRAVOLIOProductControlBenchmarkThresholdManifest.CreateDefault(),
            OfficialPolicyId)
    End Function

    Friend Shared Function Evaluate(benchmarkReport As DRAVOLIOProductControlRuntimeBenchmarkReport,
                                    thresholdManifest As DRAVOLIOProductControlBenchmarkThresholdManifest,
                                    policyId As String) As DRAVOLIOProductControlBenchmarkThresholdReport
        Dim evaluations As New List(Of DRAVOLIOProductControlBenchmarkThresholdEvaluation)()
        ' With no manifest nothing is evaluated, so the resulting report has a count of zero and
        ' cannot be ready.
        If thresholdManifest IsNot Nothing Then
            For Each threshold In thresholdManifest.Records
                If threshold Is Nothing Then Continue For
                ' A null benchmark report leaves benchmark as Nothing, and the threshold's own
                ' Evaluate decides what a missing result produces.
                Dim benchmark As DRAVOLIOProductControlRuntimeBenchmarkRecord = Nothing
                If benchmarkReport IsNot Nothing Then
                    benchmark = benchmarkReport.FindByKind(threshold.Kind)
                End If
                evaluations.Add(threshold.Evaluate(benchmark))
            Next
        End If

        ' This second pass only adds rows for benchmark kinds absent from the manifest, so a
        ' benchmark that matched a threshold is not evaluated twice.
        If benchmarkReport IsNot Nothing AndAlso thresholdManifest IsNot Nothing Then
            For Each benchmark In benchmarkReport.Records
                If benchmark Is Nothing Then Continue For
                If thresholdManifest.FindByKind(benchmark.Kind) Is Nothing Then
                    evaluations.Add(New DRAVOLIOProductControlBenchmarkThresholdEvaluation(
                        Nothing,
                        benchmark,
                        DRAVOLIOProductControlBenchmarkBaselineStatus.MissingThreshold,
                        "Benchmark result has no matching threshold policy row."))
                End If
            Next
        End If

        ' Only Nothing falls back to the official id. An empty or blank string passes through, is
        ' trimmed to empty by the report, and makes the report not ready.
        Return New DRAVOLIOProductControlBenchmarkThresholdReport(
            evaluations,
            thresholdManifest,
            benchmarkReport,
            If(policyId, OfficialPolicyId))
    End Function
End Class
End Namespace
