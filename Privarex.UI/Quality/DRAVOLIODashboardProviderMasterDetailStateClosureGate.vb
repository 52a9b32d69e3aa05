' Checks two component contracts, the dashboard grid's provider refresh and the master-detail
' view's empty and error states, and records each failed or throwing check as an error finding.
' EvaluateFindings runs the grid check before the master-detail check on one shared list, and
' Passes reports success only when neither check appended anything. Each check creates its own
' component, so the order affects only the order of the findings, not their outcome.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' v4.1.6 provider-refresh and empty/error closure gate. DashboardGrid provider refresh
    ''' must remain host-owned and preserve snapshot state; MasterDetailView must expose shared
    ''' empty/error/recovered normal-state snapshots without adding a custom state renderer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODashboardProviderMasterDetailStateClosureGate

        ''' <summary>
        ''' The private constructor keeps the class static-only.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            ' Each call re-runs both checks from scratch on fresh components.
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateDashboardProviderRefresh(findings)
            ValidateMasterDetailEmptyError(findings)
            Return findings
        End Function

        Private Shared Sub ValidateDashboardProviderRefresh(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' No widgets are added before the query, so the proof runs on the grid exactly as
                ' Create returns it.
                If Not DRAVOLIODashboardGrid.Create("Provider proof").HasWidgetProviderRefreshContractForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "dashboardgrid",
                        "DashboardGrid.ProviderRefresh",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "DashboardGrid provider-refresh contract did not preserve selection, revision, and error/recovered states."))
                End If
            Catch ex As Exception
                ' A thrown exception is logged through the silencer and then reported under the
                ' same DashboardGrid.ProviderRefresh id as a false result, with a message saying
                ' it threw.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardProviderMasterDetailStateClosureGate.Dashboard")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "dashboardgrid",
                    "DashboardGrid.ProviderRefresh",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "DashboardGrid provider-refresh contract threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateMasterDetailEmptyError(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' As with the grid, no items are added first; the view is queried as Create builds
                ' it, and only the boolean result is used.
                If Not DRAVOLIOMasterDetailView.Create("State proof").HasEmptyErrorStateFoundationForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "masterdetail",
                        "MasterDetail.EmptyErrorStates",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "MasterDetailView empty/error state foundation did not expose valid empty, error, and recovered normal snapshots."))
                End If
            Catch ex As Exception
                ' The tag names this gate and the master-detail check, separate from the dashboard
                ' tag above, so logged exceptions point to the right check.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardProviderMasterDetailStateClosureGate.MasterDetail")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "masterdetail",
                    "MasterDetail.EmptyErrorStates",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "MasterDetailView empty/error state foundation threw during validation."))
            End Try
        End Sub

    End Class

End Namespace
