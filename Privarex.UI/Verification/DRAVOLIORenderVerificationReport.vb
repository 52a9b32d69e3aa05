Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Verification

    ''' <summary>
    ''' The readiness verdict of the render-verification gate: ready when no finding blocks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationReport

        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIORenderVerificationFinding)

        ''' <summary>
        ''' Negative counts become zero. A Nothing sequence gives an empty list, and null findings
        ''' are dropped, so the LINQ in ErrorCount never meets Nothing. The filtered items are
        ''' copied into a new list, so later changes to the caller's sequence are not seen.
        ''' </summary>
        Friend Sub New(targetCount As Integer, scenarioCount As Integer, findings As IEnumerable(Of DRAVOLIORenderVerificationFinding))
            Me.TargetCount = Math.Max(0, targetCount)
            Me.ScenarioCount = Math.Max(0, scenarioCount)
            _findings = New ReadOnlyCollection(Of DRAVOLIORenderVerificationFinding)(If(findings, Array.Empty(Of DRAVOLIORenderVerificationFinding)()).Where(Function(finding) finding IsNot Nothing).ToList())
        End Sub

        ''' <summary>Non-null targets evaluated.</summary>
        Friend ReadOnly Property TargetCount As Integer

        ''' <summary>Scenarios of those targets.</summary>
        Friend ReadOnly Property ScenarioCount As Integer

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                ' This is recomputed on every read by scanning all findings. Only findings whose
                ' IsBlocking is True count, so non-blocking findings stay in Findings without
                ' affecting readiness.
                Return _findings.Where(Function(finding) finding.IsBlocking).Count()
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' A report with no findings is ready, even when TargetCount and ScenarioCount are
                ' zero.
                Return ErrorCount = 0
            End Get
        End Property

    End Class

End Namespace
