Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Verification

    ''' <summary>
    ''' The readiness verdict of the render-verification gate: ready when no finding blocks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationReport

        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIORenderVerificationFinding)

        Friend Sub New(findings As IEnumerable(Of DRAVOLIORenderVerificationFinding))
            _findings = New ReadOnlyCollection(Of DRAVOLIORenderVerificationFinding)(If(findings, Array.Empty(Of DRAVOLIORenderVerificationFinding)()).Where(Function(finding) finding IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return _findings.Count(Function(finding) finding.IsBlocking)
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

    End Class

End Namespace
