Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture

Namespace Verification

    ''' <summary>
    ''' Checks that the dashboard element coverage is closed: one row per registered component
    ''' descriptor, no unclassified row, every render-scenario row pointing at a catalog scenario
    ''' with a capture scene. An incomplete component relation graph is a warning.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageClosureAudit

        ''' <summary>
        ''' Audits whether the element coverage is closed, recording each problem as a finding on a
        ''' closure report rather than stopping at the first one. VerifyCurrent builds the coverage
        ''' without a snapshot and compares its row count with the registry's usable descriptors. It
        ''' then indexes every catalog scenario by id and checks each row for classification, a
        ''' known scenario and a registered capture scene. A relation graph with missing endpoints
        ''' adds only a warning, so it never prevents closure.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function VerifyCurrent() As DRAVOLIORenderVerificationElementCoverageClosureReport
            ' No snapshot is passed, so render-scenario rows are Missing snapshot here; the audit
            ' checks structure, not run outcomes.
            Dim coverage As DRAVOLIORenderVerificationElementCoverageReport = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(Nothing)
            Dim report As New DRAVOLIORenderVerificationElementCoverageClosureReport(coverage.ComponentCount)

            ' Null descriptors and descriptors without a component type are left out of this
            ' count.
            Dim descriptorCount As Integer = DRAVOLIOComponentRegistry.Components.Where(Function(descriptor) descriptor IsNot Nothing AndAlso descriptor.ComponentType IsNot Nothing).Count()
            If coverage.ComponentCount <> descriptorCount Then
                report.AddFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Error, "Element coverage lists " & coverage.ComponentCount & " component(s) but the registry holds " & descriptorCount & " descriptor(s).")
            End If

            Dim scenariosById As New Dictionary(Of String, DRAVOLIORenderVerificationScenario)(StringComparer.OrdinalIgnoreCase)
            For Each target As DRAVOLIORenderVerificationTarget In DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
                If target Is Nothing Then Continue For
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    ' When several targets share a scenario id, the first scenario is kept,
                    ' compared case-insensitively.
                    If Not scenariosById.ContainsKey(scenario.Id) Then scenariosById.Add(scenario.Id, scenario)
                Next
            Next

            For Each entry As DRAVOLIORenderVerificationElementCoverageEntry In coverage.Entries
                If entry.State = DRAVOLIORenderVerificationElementCoverageState.Unclassified Then
                    report.AddFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Error, entry.ComponentTypeName & " has no classified coverage evidence.")
                    ' An unclassified row yields one error and skips the scenario checks.
                    Continue For
                End If
                ' Rows without a scenario id have nothing more to check.
                If entry.ScenarioId.Length = 0 Then Continue For
                Dim scenario As DRAVOLIORenderVerificationScenario = Nothing
                If Not scenariosById.TryGetValue(entry.ScenarioId, scenario) Then
                    report.AddFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Error, entry.ComponentTypeName & " references scenario '" & entry.ScenarioId & "', which the catalog does not hold.")
                ElseIf Not DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(scenario.ComponentKey) Then
                    report.AddFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Error, entry.ComponentTypeName & " scenario '" & entry.ScenarioId & "' has no capture scene.")
                End If
            Next

            If coverage.GraphReport IsNot Nothing AndAlso Not coverage.GraphReport.IsComplete Then
                report.AddFinding(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Warning, "Component relation graph has " & coverage.GraphReport.FindingCount & " relation(s) with a missing endpoint.")
            End If
            Return report
        End Function

    End Class

End Namespace
