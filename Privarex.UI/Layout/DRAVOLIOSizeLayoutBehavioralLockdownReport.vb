Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Result of the behavioral lockdown audit: how many probes ran and what they found.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownReport

        Friend Sub New(probeCount As Integer, findings As IEnumerable(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding))
            ' A negative probe count is clamped to 0.
            Me.ProbeCount = Math.Max(0, probeCount)
            ' A Nothing sequence becomes empty, and Nothing entries are dropped. ToList copies the
            ' entries, so later changes to the caller's list do not show in Findings.
            Me.Findings = New ReadOnlyCollection(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)(If(findings, Enumerable.Empty(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)()).Where(Function(finding) finding IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property ProbeCount As Integer
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOSizeLayoutBehavioralLockdownFinding)

        Friend ReadOnly Property ErrorCount As Integer
            Get
                ' Recounted on every read rather than cached.
                Return Findings.Where(Function(finding) finding.Severity = DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Error).Count()
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                ' Counted the same way as ErrorCount; the auditor shown only adds Error findings.
                Return Findings.Where(Function(finding) finding.Severity = DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity.Warning).Count()
            End Get
        End Property

        ''' <summary>
        ''' Locked when probes ran and none reported an error.
        ''' </summary>
        Friend ReadOnly Property IsBehaviorallyLocked As Boolean
            Get
                ' With zero probes the report is never locked, even when it has no findings.
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

    End Class

End Namespace
