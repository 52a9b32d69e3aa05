' Checks the routing and shell boundary of three components, the app layout, the master-detail
' view and the split view, each built fresh for its own check, and records any failed or throwing
' proof as an error finding. EvaluateFindings runs them in that order on one shared list, so
' findings are grouped the same way. Passes is true only when no check appended anything. Only the
' master-detail check prepares its component, adding one item before the proof is queried; the
' other two query the component as Create returns it.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' v4.1.4 routing/shell boundary closure gate. Navigation state and route ownership remain
    ''' in external host/routing packages, while AppLayout, MasterDetailView, and SplitView keep
    ''' the shared shell boundary deterministic and visual-only.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORoutingShellBoundaryClosureGate

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            ' Nothing is cached; every call rebuilds all three components and re-runs their
            ' proofs.
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' The three validators append to this one list, at most one finding each in the normal
            ' case.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateAppLayout(findings)
            ValidateMasterDetailView(findings)
            ValidateSplitView(findings)
            Return findings
        End Function

        Private Shared Sub ValidateAppLayout(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The layout is created and queried in one expression with no setup, and only the
                ' boolean result is used.
                If Not DRAVOLIOAppLayout.Create("Route boundary proof").HasRouteOwnershipBoundaryForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "applayout",
                        "AppLayout.RoutingOwnership",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "AppLayout route/page ownership boundary did not prove a safe visual-only host boundary."))
                End If
            Catch ex As Exception
                ' The exception is logged through the silencer with a tag naming this gate and
                ' check, then reported under AppLayout.RoutingOwnership, the same id as a false
                ' result.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIORoutingShellBoundaryClosureGate.AppLayout")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "applayout",
                    "AppLayout.RoutingOwnership",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "AppLayout route/page ownership boundary threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateMasterDetailView(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The view is kept in a local because an item must be added before the boundary
                ' proof is queried.
                Dim view As DRAVOLIOMasterDetailView = DRAVOLIOMasterDetailView.Create("Routing boundary proof")
                ' One item is added so the proof runs on a populated view; the last argument is
                ' passed as Nothing.
                view.AddItem("case-1", "Case 1", "Boundary", "Detail", "Routing remains outside the control.", Nothing)
                ' The proof is reached only if AddItem returns normally; an exception from either
                ' call lands in the Catch below.
                If Not view.HasRoutingPublicAdapterBoundaryForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "masterdetail",
                        "MasterDetail.RoutingPublicAdapter",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "MasterDetailView routing/public-adapter boundary did not prove a safe visual/source-projection boundary."))
                End If
            Catch ex As Exception
                ' Both a failed AddItem and a throwing proof end up as a
                ' MasterDetail.RoutingPublicAdapter error finding.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIORoutingShellBoundaryClosureGate.MasterDetail")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "masterdetail",
                    "MasterDetail.RoutingPublicAdapter",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "MasterDetailView routing/public-adapter boundary threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateSplitView(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The split view is checked last and, like the layout, with no setup before the
                ' proof is queried.
                If Not DRAVOLIOSplitView.Create("Shell boundary proof").HasShellIntegrationBoundaryForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "splitview",
                        "SplitView.ShellIntegration",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "SplitView shell integration boundary did not prove a safe host-owned shell boundary."))
                End If
            Catch ex As Exception
                ' The tag names the split view check so its logged exception is kept apart from
                ' the two above; the finding keeps the SplitView.ShellIntegration id.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIORoutingShellBoundaryClosureGate.SplitView")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "splitview",
                    "SplitView.ShellIntegration",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "SplitView shell integration boundary threw during validation."))
            End Try
        End Sub

    End Class

End Namespace
