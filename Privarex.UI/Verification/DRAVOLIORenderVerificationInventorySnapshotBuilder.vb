' Counts the render-verification catalog and reads theme, localization and motion readiness, then
' packs those numbers into one inventory snapshot. Build first walks each target and its scenarios
' to get target, scenario and distinct component totals. It then queries each subsystem once and
' reuses those results for both the summary metric rows and the per-value fact rows. Status
' strings come from each subsystem's readiness flag, except the verification status, which
' compares registered capture scenes with distinct components.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Privarex.UI.Localization
Imports Privarex.UI.Motion
Imports Privarex.UI.ThemeStudio

Namespace Verification

''' <summary>
''' Builder that derives snapshot values from existing production catalogs and
''' render targets. No fake coverage values are introduced here.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationInventorySnapshotBuilder
    ''' <summary>
    ''' The private constructor keeps the class shared-only, so Build is the entry point.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new snapshot on every call and keeps no state between calls.
    ''' </summary>
    Friend Shared Function Build() As DRAVOLIORenderVerificationInventorySnapshot
        Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) = DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
        Dim targetCount As Integer = 0
        Dim scenarioCount As Integer = 0
        ' Keys are trimmed before they are added and compared ignoring case, so "Button", "button
        ' " and "BUTTON" count as one component.
        Dim componentSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A Nothing target list leaves all three totals at zero instead of failing.
        If targets IsNot Nothing Then
            ' Counts every list element, including any Nothing targets that the loop below skips.
            targetCount = targets.Count
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target IsNot Nothing AndAlso target.Scenarios IsNot Nothing Then
                    ' Adds the full scenario list size, so Nothing scenarios and scenarios with
                    ' blank component keys still count as scenarios even though they add no
                    ' component.
                    scenarioCount += target.Scenarios.Count
                    For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                        ' Blank or whitespace-only keys are skipped so they never become an empty
                        ' component entry.
                        If scenario IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(scenario.ComponentKey) Then
                            componentSet.Add(scenario.ComponentKey.Trim())
                        End If
                    Next
                End If
            Next
        End If

        ' Each subsystem is queried once, and the metric rows and fact rows below read the same
        ' objects, so their numbers agree within one snapshot.
        Dim themeSnapshot As DRAVOLIOThemeStudioSnapshot = DRAVOLIOThemeStudio.CreateSnapshot()
        Dim themeReadiness As DRAVOLIOThemeStudioReadinessReport = DRAVOLIOThemeStudio.EvaluateReadiness()
        Dim localizationSnapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalization.CreateSnapshot()
        Dim localizationReadiness As DRAVOLIOLocalizationReadinessReport = DRAVOLIOLocalization.EvaluateReadiness()
        Dim motionReadiness As DRAVOLIOMotionReadinessReport = DRAVOLIOMotionSystem.EvaluateReadiness()
        Dim registeredSceneCount As Integer = DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneCount
        ' Theme and localization use their IsReady flag, while motion uses
        ' ReadyForCommercialFoundation; a False value maps to "Review".
        Dim themeStatus As String = If(themeReadiness.IsReady, "Ready", "Review")
        Dim localizationStatus As String = If(localizationReadiness.IsReady, "Ready", "Review")
        Dim motionStatus As String = If(motionReadiness.ReadyForCommercialFoundation, "Ready", "Review")
        ' Only the totals are compared. With 10 distinct components, 10 or 12 registered scenes
        ' give "Ready" and 9 give "Review"; which scene belongs to which component is not checked
        ' here.
        Dim verificationStatus As String = If(registeredSceneCount >= componentSet.Count, "Ready", "Review")

        ' Five rows, each with a label, a comma-joined key=value summary, text naming the call the
        ' numbers came from, and a status. The motion summary's "ReducedMotion=available" and the
        ' whole approval-policy row are fixed text with status "Locked", not derived from any
        ' query.
        Dim metrics As New List(Of DRAVOLIORenderVerificationInventoryMetric) From {
            New DRAVOLIORenderVerificationInventoryMetric("Theme Studio", "Themes=" & FormatNumber(themeSnapshot.ThemeCount) & ", Materials=" & FormatNumber(themeSnapshot.MaterialCount) & ", Roles=" & FormatNumber(themeSnapshot.RoleCount) & ", Styles=" & FormatNumber(themeSnapshot.VisualStyleCount) & ", Contrast=" & FormatNumber(themeSnapshot.ContrastCheckCount), "DRAVOLIOThemeStudio.CreateSnapshot", themeStatus),
            New DRAVOLIORenderVerificationInventoryMetric("Localization / RTL", "Cultures=" & FormatNumber(localizationSnapshot.CultureCount) & ", Strings=" & FormatNumber(localizationSnapshot.LocalizedStringCount) & ", Formats=" & FormatNumber(localizationSnapshot.FormatSampleCount) & ", Expansion=" & FormatNumber(localizationSnapshot.ExpansionSampleCount) & ", RTL=" & FormatBool(localizationSnapshot.HasRightToLeftCulture), "DRAVOLIOLocalization.CreateSnapshot", localizationStatus),
            New DRAVOLIORenderVerificationInventoryMetric("Motion System", "Tokens=" & FormatNumber(motionReadiness.TokenCount) & ", Consumers=" & FormatNumber(motionReadiness.ConsumerCount) & ", Runtime=" & FormatNumber(motionReadiness.RuntimeProvenConsumerCount) & ", DeclaredOnly=" & FormatNumber(motionReadiness.DeclaredOnlyConsumerCount) & ", FloatInherited=" & FormatNumber(motionReadiness.FloatRuntimeInheritedConsumerCount) & ", ReducedMotion=available", "DRAVOLIOMotionSystem.EvaluateReadiness", motionStatus),
            New DRAVOLIORenderVerificationInventoryMetric("Render Verification", "Targets=" & FormatNumber(targetCount) & ", Scenarios=" & FormatNumber(scenarioCount) & ", Components=" & FormatNumber(componentSet.Count) & ", Scenes=" & FormatNumber(registeredSceneCount), "TargetCatalog + SceneRegistry", verificationStatus),
            New DRAVOLIORenderVerificationInventoryMetric("Approval Policy", "BaselineSeeded is review evidence; Passed requires an existing approved baseline", "Gateway + Runner + Gate", "Locked")
        }

        ' Fact rows hold one value each and are grouped by the first string. They overlap the
        ' metrics only in part: contrast and expansion counts appear only in metrics, timeline
        ' runner and frame consumer counts appear only here, and the last two rows are fixed
        ' "Locked" entries.
        Dim facts As New List(Of DRAVOLIORenderVerificationInventoryFact) From {
            New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Themes", FormatNumber(themeSnapshot.ThemeCount), themeStatus),
            New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Materials", FormatNumber(themeSnapshot.MaterialCount), themeStatus),
            New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Roles", FormatNumber(themeSnapshot.RoleCount), themeStatus),
            New DRAVOLIORenderVerificationInventoryFact("Theme Studio", "Styles", FormatNumber(themeSnapshot.VisualStyleCount), themeStatus),
            New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Targets", FormatNumber(targetCount), verificationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Scenarios", FormatNumber(scenarioCount), verificationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Components", FormatNumber(componentSet.Count), verificationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Render Verification", "Scenes", FormatNumber(registeredSceneCount), verificationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "Cultures", FormatNumber(localizationSnapshot.CultureCount), localizationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "Strings", FormatNumber(localizationSnapshot.LocalizedStringCount), localizationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "Formats", FormatNumber(localizationSnapshot.FormatSampleCount), localizationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Localization / RTL", "RTL", FormatBool(localizationSnapshot.HasRightToLeftCulture), localizationStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Tokens", FormatNumber(motionReadiness.TokenCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Consumers", FormatNumber(motionReadiness.ConsumerCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Runtime proven", FormatNumber(motionReadiness.RuntimeProvenConsumerCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Declared only", FormatNumber(motionReadiness.DeclaredOnlyConsumerCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Timeline runners", FormatNumber(motionReadiness.TimelineRunnerConsumerCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Frame consumers", FormatNumber(motionReadiness.FrameConsumerCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Float inherited", FormatNumber(motionReadiness.FloatRuntimeInheritedConsumerCount), motionStatus),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Baseline", "Locked", "Locked"),
            New DRAVOLIORenderVerificationInventoryFact("Motion + Policy", "Host", "Deterministic", "Locked")
        }

        Return New DRAVOLIORenderVerificationInventorySnapshot(targetCount, scenarioCount, componentSet.Count, registeredSceneCount, metrics, facts)
    End Function

    ''' <summary>
    ''' Invariant culture keeps the digits and sign independent of the current thread culture, so
    ''' snapshot text is the same on every machine.
    ''' </summary>
    Private Shared Function FormatNumber(ByVal value As Integer) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Booleans render as lowercase "yes" or "no", the form used for RTL in both the metrics and
    ''' the facts.
    ''' </summary>
    Private Shared Function FormatBool(ByVal value As Boolean) As String
        Return If(value, "yes", "no")
    End Function
End Class

End Namespace
