' Runs three independent readiness checks, one each against a newly created dashboard grid, app
' layout and split view, and turns every failed or throwing check into an error-severity finding.
' EvaluateFindings calls the validators in a fixed order and passes them one shared list that each
' appends to, so findings come back grouped as grid, then layout, then split view. Passes is true
' only when that list comes back empty. Each validator builds its own component, so no state
' carries over between checks or between calls.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' v4.1.9 integration path closure gate. Provider adapters, responsive host adoption,
    ''' and SplitView host-data proofs must preserve host ownership instead of becoming public
    ''' shared storage, artifact, or shell management APIs.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODashboardProviderHostAdoptionClosureGate

        ''' <summary>
        ''' The only constructor is private, so the class cannot be instantiated and is used only
        ''' through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing is cached: each call re-creates all three components and re-runs every check, so
        ''' a caller that also needs the findings should call EvaluateFindings once and test its
        ''' Count.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' The list is mutable so the validators can append to it, but it is handed back
            ' through the read-only interface type.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateDashboardProviderAdapterPolicy(findings)
            ValidateAppLayoutHostAdoption(findings)
            ValidateSplitViewHostAdoption(findings)
            Return findings
        End Function

        Private Shared Sub ValidateDashboardProviderAdapterPolicy(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The grid is created and queried in one expression, so the instance is dropped
                ' right after the check; consumers match the area key and check id, not the
                ' message text.
                If Not DRAVOLIODashboardGrid.Create("Provider adapter policy proof").HasProviderAdapterPolicyForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "dashboardgrid",
                        "DashboardGrid.PublicProviderAdapter",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "DashboardGrid provider adapter policy did not prove internal-only provider refresh with no public adapter, storage, or shell refresh ownership."))
                End If
            Catch ex As Exception
                ' An exception counts as a failure, never a pass: it goes to the diagnostic
                ' silencer under a tag naming this gate and check, then a finding is added with
                ' the same area and id as the false-result case, so both ways of failing share one
                ' id.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardProviderHostAdoptionClosureGate.DashboardGrid")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "dashboardgrid",
                    "DashboardGrid.PublicProviderAdapter",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "DashboardGrid provider adapter policy threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateAppLayoutHostAdoption(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The layout check runs even if the grid check failed or threw, because each
                ' validator catches its own exceptions and nothing is returned early.
                If Not DRAVOLIOAppLayout.Create("Responsive shell adoption proof").HasResponsiveShellHostAdoptionForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "applayout",
                        "AppLayout.ResponsiveShellAdoption",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "AppLayout host adoption proof did not prove safe host-owned responsive shell adoption."))
                End If
            Catch ex As Exception
                ' The tag differs for each check so a swallowed exception can be traced to the
                ' component that raised it.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardProviderHostAdoptionClosureGate.AppLayout")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "applayout",
                    "AppLayout.ResponsiveShellAdoption",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "AppLayout host adoption proof threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateSplitViewHostAdoption(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The split view is checked last; its failure message names persistence, focus and
                ' announcement adoption, so keep that wording in step with what the proof method
                ' checks.
                If Not DRAVOLIOSplitView.Create("Host adoption proof").HasHostAdoptionProofForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "splitview",
                        "SplitView.HostAdoptionProof",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "SplitView host adoption proof did not prove safe host-owned persistence/focus/announcement adoption."))
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODashboardProviderHostAdoptionClosureGate.SplitView")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "splitview",
                    "SplitView.HostAdoptionProof",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "SplitView host adoption proof threw during validation."))
            End Try
        End Sub

    End Class

End Namespace
