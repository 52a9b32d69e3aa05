Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Verification

    ''' <summary>
    ''' Result of the render-verification coverage audit: each finding's code is a
    ''' DRAVOLIORenderVerificationCoverageFindingKind. Complete when there is no finding.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCoverageReport

        ''' <summary>
        ''' ToList builds a new list, so later changes to the sequence passed in do not show in the
        ''' report.
        ''' </summary>
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIORenderVerificationFinding)

        Friend Sub New(scenarioCount As Integer, sceneCount As Integer, coverageEntryCount As Integer, findings As IEnumerable(Of DRAVOLIORenderVerificationFinding))
            ' Negative counts are clamped to 0.
            Me.ScenarioCount = Math.Max(0, scenarioCount)
            Me.SceneCount = Math.Max(0, sceneCount)
            Me.CoverageEntryCount = Math.Max(0, coverageEntryCount)
            ' Null findings become an empty list, and null items are dropped. FindingCount and
            ' IsComplete therefore see only real findings.
            _findings = New ReadOnlyCollection(Of DRAVOLIORenderVerificationFinding)(If(findings, Array.Empty(Of DRAVOLIORenderVerificationFinding)()).Where(Function(finding) finding IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property ScenarioCount As Integer
        Friend ReadOnly Property SceneCount As Integer
        Friend ReadOnly Property CoverageEntryCount As Integer

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return _findings.Count
            End Get
        End Property

        Friend ReadOnly Property IsComplete As Boolean
            Get
                ' Only findings decide this. A report with zero scenarios and zero findings still
                ' counts as complete.
                Return _findings.Count = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' For example: "Render Verification coverage: 12 scenario(s), 10 capture scene(s),
                ' 30 component coverage row(s), 2 finding(s)."
                Return "Render Verification coverage: " & ScenarioCount.ToString(CultureInfo.InvariantCulture) & " scenario(s), " &
                    SceneCount.ToString(CultureInfo.InvariantCulture) & " capture scene(s), " &
                    CoverageEntryCount.ToString(CultureInfo.InvariantCulture) & " component coverage row(s), " &
                    FindingCount.ToString(CultureInfo.InvariantCulture) & " finding(s)."
            End Get
        End Property

        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            ' A negative maxItems becomes 0 and yields an empty list. Otherwise the first maxItems
            ' findings are taken in report order, as given by each finding's ToString.
            Return _findings.Take(Math.Max(0, maxItems)).Select(Function(finding) finding.ToString()).ToList().AsReadOnly()
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            ' The summary line comes first, followed by at most 15 findings. With 20 findings the
            ' list has 16 lines, and the remaining 5 are left out without a note.
            Dim details As New List(Of String) From {Summary}
            details.AddRange(CreateFindingDetails(15))
            Return details.AsReadOnly()
        End Function

    End Class

End Namespace
