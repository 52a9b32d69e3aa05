' Holds the outcome of one verification run: captured snapshots, per-scenario diff results and
' gate findings, each stored as an array with null entries dropped. The pass verdict and the
' per-outcome counts are derived from these lists each time they are read. Approval is tracked
' separately from passing, through the number of seeded baselines.
Namespace Verification
    ''' <summary>Captures generated snapshots, comparison results, and findings.</summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationRunResult
        Private ReadOnly _snapshots As IReadOnlyList(Of DRAVOLIORenderSnapshotResult)
        Private ReadOnly _diffs As IReadOnlyList(Of DRAVOLIORenderDiffResult)
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)

        Friend Sub New(snapshots As IEnumerable(Of DRAVOLIORenderSnapshotResult), diffs As IEnumerable(Of DRAVOLIORenderDiffResult), findings As IEnumerable(Of DRAVOLIORenderVerificationFinding))
            ' A null sequence becomes an empty array, and ToArray takes a copy of the filtered
            ' items, so later changes to the caller's collection do not change this result.
            _snapshots = If(snapshots Is Nothing, Array.Empty(Of DRAVOLIORenderSnapshotResult)(), snapshots.Where(Function(snapshot) snapshot IsNot Nothing).ToArray())
            _diffs = If(diffs Is Nothing, Array.Empty(Of DRAVOLIORenderDiffResult)(), diffs.Where(Function(diff) diff IsNot Nothing).ToArray())
            _findings = If(findings Is Nothing, Array.Empty(Of DRAVOLIORenderVerificationFinding)(), findings.Where(Function(finding) finding IsNot Nothing).ToArray())
        End Sub

        Friend ReadOnly Property Snapshots As IReadOnlyList(Of DRAVOLIORenderSnapshotResult)
            Get
                Return _snapshots
            End Get
        End Property

        Friend ReadOnly Property Diffs As IReadOnlyList(Of DRAVOLIORenderDiffResult)
            Get
                Return _diffs
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Three conditions must all hold: no finding is blocking, at least one diff exists, and
        ''' every diff reports Passed.
        ''' </summary>
        Friend ReadOnly Property Passed As Boolean
            Get
                ' The diff count check means an empty run never passes, even with no findings.
                ' This covers a run the gate stopped before any capture, and a run with no
                ' scenarios.
                Return _findings.All(Function(finding) Not finding.IsBlocking) AndAlso
                       _diffs.Count > 0 AndAlso
                       _diffs.All(Function(diff) diff.Passed)
            End Get
        End Property

        Friend ReadOnly Property MatchedScenarioCount As Integer
            Get
                ' Each count walks the whole diff list on every read and matches a single outcome
                ' value.
                Return _diffs.Where(Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.Passed).Count()
            End Get
        End Property

        Friend ReadOnly Property SeededScenarioCount As Integer
            Get
                Return _diffs.Where(Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.BaselineSeeded).Count()
            End Get
        End Property

        Friend ReadOnly Property FailedScenarioCount As Integer
            Get
                Return _diffs.Where(Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.Failed).Count()
            End Get
        End Property

        Friend ReadOnly Property InvalidScenarioCount As Integer
            Get
                Return _diffs.Where(Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.Invalid).Count()
            End Get
        End Property

        ''' <summary>
        ''' This is true as soon as any baseline was seeded, whatever Passed returns, so callers can
        ''' check approval and pass status separately.
        ''' </summary>
        Friend ReadOnly Property RequiresApproval As Boolean
            Get
                Return SeededScenarioCount > 0
            End Get
        End Property
    End Class
End Namespace
