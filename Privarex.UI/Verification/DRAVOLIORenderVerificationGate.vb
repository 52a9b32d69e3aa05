Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' Checks before a run that there is a store and at least one valid scenario, and that
    ''' scenario ids are unique (they name the PNG files).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationGate

        ''' <summary>
        ''' Validates a target list and a baseline store before a run and returns every problem as a
        ''' finding in one report instead of throwing. Evaluate counts targets and scenarios. It
        ''' flags empty targets as warnings, and flags invalid scenarios, duplicate ids, a run with
        ''' no scenarios and a missing store as errors.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Evaluate(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget), store As DRAVOLIORenderBaselineStore) As DRAVOLIORenderVerificationReport
            Dim findings As New List(Of DRAVOLIORenderVerificationFinding)()
            If store Is Nothing Then
                findings.Add(New DRAVOLIORenderVerificationFinding("store-missing", "No baseline store was supplied.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If

            Dim targetCount As Integer = 0
            Dim scenarioCount As Integer = 0
            ' Case-insensitive, so "Card-1" and "card-1" count as the same id.
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If targets IsNot Nothing Then
                For Each target As DRAVOLIORenderVerificationTarget In targets
                    If target Is Nothing Then Continue For
                    targetCount += 1
                    ' An empty target is only a warning, because the run can still have scenarios
                    ' from other targets.
                    If target.ScenarioCount = 0 Then
                        findings.Add(New DRAVOLIORenderVerificationFinding("target-empty", "Target '" & target.Id & "' has no scenarios.", DRAVOLIORenderVerificationFindingSeverity.Warning))
                    End If
                    For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                        ' Every scenario is counted, invalid and duplicate ones included.
                        scenarioCount += 1
                        If Not scenario.IsValid Then
                            findings.Add(New DRAVOLIORenderVerificationFinding("scenario-invalid", "Scenario is not valid: " & scenario.ToString(), DRAVOLIORenderVerificationFindingSeverity.Error))
                        ElseIf Not ids.Add(scenario.Id) Then
                            findings.Add(New DRAVOLIORenderVerificationFinding("scenario-duplicate", "Scenario id is used twice: " & scenario.Id, DRAVOLIORenderVerificationFindingSeverity.Error))
                        End If
                    Next
                Next
            End If

            ' Nothing as the target list, only null targets, or targets with no scenarios all lead
            ' to this error.
            If scenarioCount = 0 Then
                findings.Add(New DRAVOLIORenderVerificationFinding("scenarios-missing", "No render-verification scenario was supplied.", DRAVOLIORenderVerificationFindingSeverity.Error))
            End If
            Return New DRAVOLIORenderVerificationReport(targetCount, scenarioCount, findings)
        End Function

    End Class

End Namespace
