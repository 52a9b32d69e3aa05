' Checks that four container components can host child components, adding one child first to the
' dashboard grid and the master-detail view but adding nothing to the app layout or split view
' before their proofs are queried. EvaluateFindings runs grid, master-detail, layout and split
' view in that order on one shared list, and each validator appends an error finding when its
' proof returns false or throws. Passes is true only when no validator appended anything. Each
' validator creates its own component, so one check's setup never leaks into another.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' v4.1.3 hosted-content contract closure gate.
    ''' Nested containers must host real DRAVOLIO child components, preserve deterministic snapshots,
    ''' and unregister children without accepting a Panel-only simulation as complete.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOHostingContractClosureGate

        ''' <summary>
        ''' The private constructor leaves only the Shared entry points usable.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            ' Nothing is cached, so every call repeats the setup calls and proofs for all four
            ' components.
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' The order of the four calls sets only the order of findings in the returned list,
            ' since no state is shared between them.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateDashboardGrid(findings)
            ValidateMasterDetailView(findings)
            ValidateAppLayout(findings)
            ValidateSplitView(findings)
            Return findings
        End Function

        Private Shared Sub ValidateDashboardGrid(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The grid is kept in a local here, unlike the one-expression checks, because a
                ' widget must be added before the proof is queried.
                Dim grid As DRAVOLIODashboardGrid = DRAVOLIODashboardGrid.Create("Hosting proof")
                ' One widget is added so the hosting proof runs on a grid that already holds a
                ' child; the arguments are passed as given.
                grid.AddWidget("sales", "Sales", "42", "Hosted", 1, 1)
                ' The result is read only after AddWidget returns, so an exception from AddWidget
                ' lands in the Catch and is reported as this same check having thrown.
                If Not grid.HasWidgetHostingContractForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "dashboardgrid",
                        "DashboardGrid.ChildHosting",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "DashboardGrid hosted-widget contract did not register, snapshot, and unregister a real DRAVOLIO child."))
                End If
            Catch ex As Exception
                ' The exception is logged through the silencer under a tag naming this gate and
                ' check, then turned into a DashboardGrid.ChildHosting error finding, the same id
                ' as the false-result case.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOHostingContractClosureGate.DashboardGrid")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "dashboardgrid",
                    "DashboardGrid.ChildHosting",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "DashboardGrid hosted-widget contract threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateMasterDetailView(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The view is kept in a local so an item can be added before the detail-host proof
                ' is queried.
                Dim view As DRAVOLIOMasterDetailView = DRAVOLIOMasterDetailView.Create("Hosting proof")
                ' One item is added so the view has a detail to host; the last argument is passed
                ' as Nothing.
                view.AddItem("case-1", "Case 1", "Detail", "Detail host", "Hosted detail", Nothing)
                If Not view.HasDetailHostingContractForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "masterdetail",
                        "MasterDetail.DetailHosting",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "MasterDetailView detail-host contract did not register, snapshot, and unregister a real DRAVOLIO child."))
                End If
            Catch ex As Exception
                ' Failures in AddItem or in the proof both end here and are reported under
                ' MasterDetail.DetailHosting.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOHostingContractClosureGate.MasterDetail")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "masterdetail",
                    "MasterDetail.DetailHosting",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "MasterDetailView detail-host contract threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateAppLayout(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The layout is queried with no children added here, so the proof works on the
                ' layout as Create returns it.
                Dim layout As DRAVOLIOAppLayout = DRAVOLIOAppLayout.Create("Hosting proof")
                If Not layout.HasSlotHostingContractForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "applayout",
                        "AppLayout.ChildSlotHosting",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "AppLayout slot-hosting contract did not register, snapshot, and unregister real DRAVOLIO children."))
                End If
            Catch ex As Exception
                ' A throwing layout check becomes an AppLayout.ChildSlotHosting error finding
                ' after being logged.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOHostingContractClosureGate.AppLayout")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "applayout",
                    "AppLayout.ChildSlotHosting",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "AppLayout slot-hosting contract threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateSplitView(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                Dim splitView As DRAVOLIOSplitView = DRAVOLIOSplitView.Create("Hosting proof")
                ' As with the layout, no child is added before the proof is queried.
                If Not splitView.HasPaneHostingContractForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "splitview",
                        "SplitView.ChildContentHosting",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "SplitView pane-hosting contract did not register, snapshot, and unregister real DRAVOLIO children."))
                End If
            Catch ex As Exception
                ' The tag names the split view check so a logged exception can be told apart from
                ' the other three.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOHostingContractClosureGate.SplitView")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "splitview",
                    "SplitView.ChildContentHosting",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "SplitView pane-hosting contract threw during validation."))
            End Try
        End Sub

    End Class

End Namespace
