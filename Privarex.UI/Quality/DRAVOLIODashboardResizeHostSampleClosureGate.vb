' Runs three checks covering dashboard keyboard resizing and sample host adoption for the app
' layout and split view, each against a newly created component, and records any failure as an
' error finding. EvaluateFindings calls the validators in a fixed order with one shared list, so
' findings are grouped as grid, then layout, then split view. Passes is true only when that list
' is empty. Every validator catches its own exceptions, so a failure or exception in one check
' never stops the checks after it.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' v4.1.10 keyboard resize and host sample closure gate. Dashboard/shell/layout sample
    ''' coverage must remain deterministic and host-owned without turning host policies into
    ''' shared storage, navigation, native drag, or shell-management ownership.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODashboardResizeHostSampleClosureGate

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; only the Shared members
        ''' are used.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            ' No result is cached; each call rebuilds the components and re-runs all three checks.
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' One list is shared by all three validators, and each appends at most one finding to
            ' it in the normal case.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateDashboardKeyboardResizeThresholds(findings)
            ValidateAppLayoutRealHostSample(findings)
            ValidateSplitViewRealHostSample(findings)
            Return findings
        End Function

        Private Shared Sub ValidateDashboardKeyboardResizeThresholds(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The grid is created and queried in one expression; its finding message lists
                ' bounded spans, hosted widget state, readable resize text and a bounded widget
                ' window as the points the proof covers.
                If Not DRAVOLIODashboardGrid.Create("Dashboard resize thresholds proof").HasKeyboardResizeThresholdsForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "dashboardgrid",
                        "DashboardGrid.KeyboardResizeThresholds",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "DashboardGrid keyboard/a11y resize threshold proof did not prove bounded spans, hosted widget state, readable resize text, and bounded widget window behavior."))
                End If
            Catch ex As Exception
                ' The exception is passed to the silencer with a tag naming this gate and check,
                ' then reported under the same DashboardGrid.KeyboardResizeThresholds id as a
                ' false result, so downstream consumers see one id whichever way the check failed.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardResizeHostSampleClosureGate.DashboardGrid")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "dashboardgrid",
                    "DashboardGrid.KeyboardResizeThresholds",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "DashboardGrid keyboard/a11y resize threshold proof threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateAppLayoutRealHostSample(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The layout sample check gets its own instance, so it is unaffected by the grid
                ' check's outcome.
                If Not DRAVOLIOAppLayout.Create("AppLayout real host adoption sample").HasRealHostAdoptionSampleForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "applayout",
                        "AppLayout.RealHostAdoptionSample",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "AppLayout real host adoption sample did not prove compact/wide host scenarios while keeping routing and PageHost ownership external."))
                End If
            Catch ex As Exception
                ' A throwing layout sample is treated as a failure, not skipped, and keeps the
                ' AppLayout.RealHostAdoptionSample id.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardResizeHostSampleClosureGate.AppLayout")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "applayout",
                    "AppLayout.RealHostAdoptionSample",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "AppLayout real host adoption sample threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateSplitViewRealHostSample(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The split view sample is checked last; its failure message lists focus handoff,
                ' announcement intent, persistence intent and external native shell ownership.
                If Not DRAVOLIOSplitView.Create("SplitView real host adoption sample").HasRealHostAdoptionSampleForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "splitview",
                        "SplitView.RealHostAdoptionSample",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "SplitView real host adoption sample did not prove focus handoff, announcement intent, persistence intent, and external native shell ownership."))
                End If
            Catch ex As Exception
                ' The tag ends in SplitView so this exception is logged apart from the two checks
                ' above.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardResizeHostSampleClosureGate.SplitView")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "splitview",
                    "SplitView.RealHostAdoptionSample",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "SplitView real host adoption sample threw during validation."))
            End Try
        End Sub

    End Class

End Namespace
