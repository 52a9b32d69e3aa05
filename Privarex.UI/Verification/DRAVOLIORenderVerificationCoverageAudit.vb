Option Strict On
Option Explicit On

Imports Privarex.UI.Certification

Namespace Verification

    ''' <summary>
    ''' Compares the target catalog, the capture-scene registry and the component coverage map:
    ''' every scenario needs a scene, every scene a scenario, every target scenarios, every
    ''' component a classified coverage row, and every referenced scenario id a catalog scenario.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCoverageAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Three passes run in order. The first pass over the catalog fills the scenario id set and
        ''' the component key set. The orphan-scene pass and the coverage pass then rely on those
        ''' sets. Findings appear in that order: per target, then orphan scenes, then coverage rows.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIORenderVerificationCoverageReport
            Dim findings As New List(Of DRAVOLIORenderVerificationFinding)()
            ' Both sets ignore case, so a scenario key "Button" marks a registered scene "button"
            ' as used.
            Dim scenarioIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim usedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' This counts every scenario, including repeated ids, while scenarioIds keeps only
            ' distinct ids. The count can therefore exceed scenarioIds.Count.
            Dim scenarioCount As Integer = 0

            For Each target As DRAVOLIORenderVerificationTarget In DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
                ' A null target adds no finding and no count.
                If target Is Nothing Then Continue For
                ' A target with no scenarios gets one finding and adds nothing to the sets.
                If target.ScenarioCount = 0 Then
                    Add(findings, DRAVOLIORenderVerificationCoverageFindingKind.UnusedTarget, "Target '" & target.Id & "' has no scenario.")
                End If
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    scenarioCount += 1
                    ' HashSet.Add ignores a repeated id, so a duplicate scenario id raises no
                    ' finding.
                    scenarioIds.Add(scenario.Id)
                    usedKeys.Add(scenario.ComponentKey)
                    ' The check runs per scenario: three scenarios sharing one unregistered key
                    ' give three findings.
                    If Not DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(scenario.ComponentKey) Then
                        Add(findings, DRAVOLIORenderVerificationCoverageFindingKind.MissingCaptureScene, "Scenario '" & scenario.Id & "' uses component key '" & scenario.ComponentKey & "' without a capture scene.")
                    End If
                Next
            Next

            ' A scene counts as an orphan only if no catalog scenario, in any target, uses its
            ' key.
            For Each key As String In DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneKeys
                If Not usedKeys.Contains(key) Then
                    Add(findings, DRAVOLIORenderVerificationCoverageFindingKind.OrphanCaptureScene, "Capture scene '" & key & "' is used by no scenario.")
                End If
            Next

            ' If the coverage map returns Nothing, coverageCount stays 0 and no coverage findings
            ' are added.
            Dim coverage As DRAVOLIOQualityComponentCoverageReport = DRAVOLIOQualityComponentCoverageMap.BuildCurrent()
            Dim coverageCount As Integer = 0
            If coverage IsNot Nothing Then
                For Each entry As DRAVOLIOQualityComponentCoverageEntry In coverage.Entries
                    If entry Is Nothing Then Continue For
                    coverageCount += 1
                    ' One entry can add two findings, one for a blocking gap and one for an
                    ' unknown scenario id.
                    If entry.HasBlockingGap Then
                        Add(findings, DRAVOLIORenderVerificationCoverageFindingKind.UnmappedComponentCoverage, "Component '" & entry.ComponentTypeName & "' has no classified coverage evidence.")
                    End If
                    ' An entry with an empty ScenarioId references no scenario and is not checked
                    ' against the catalog.
                    If entry.ScenarioId.Length > 0 AndAlso Not scenarioIds.Contains(entry.ScenarioId) Then
                        Add(findings, DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario, "Component '" & entry.ComponentTypeName & "' references scenario '" & entry.ScenarioId & "', which the catalog does not hold.")
                    End If
                Next
            End If

            ' The scene count comes from the showcase registry, not from the keys seen in the
            ' catalog.
            Return New DRAVOLIORenderVerificationCoverageReport(scenarioCount, DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneCount, coverageCount, findings)
        End Function

        ''' <summary>
        ''' The finding code is the enum member's name, for example "OrphanCaptureScene", so a
        ''' consumer can match on it as text. Every finding is an Error.
        ''' </summary>
        Private Shared Sub Add(findings As List(Of DRAVOLIORenderVerificationFinding), kind As DRAVOLIORenderVerificationCoverageFindingKind, message As String)
            findings.Add(New DRAVOLIORenderVerificationFinding(kind.ToString(), message, DRAVOLIORenderVerificationFindingSeverity.Error))
        End Sub

    End Class

End Namespace
