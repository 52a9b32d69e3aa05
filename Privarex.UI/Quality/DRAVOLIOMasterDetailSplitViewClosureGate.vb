' Runs two checks, item virtualization on a new master-detail view and the keyboard splitter on a
' new split view, and records each failure or exception as an error finding. EvaluateFindings runs
' master-detail first, then split view, on one shared list, and Passes is true only when the list
' is empty. Neither check adds items or panes before its proof is queried, so each proof sees the
' component exactly as Create returns it.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' v4.1.7 master-detail/split-view closure gate. MasterDetailView proves bounded item
    ''' virtualization over source projections, while SplitView proves a deterministic keyboard
    ''' splitter contract without owning native drag/persistence loops in the shared core.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMasterDetailSplitViewClosureGate

        ''' <summary>
        ''' The private constructor keeps the class static-only.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            ' Each call re-creates both components and re-runs both proofs.
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' Both validators append to this one list, which is returned through the read-only
            ' interface type.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ValidateMasterDetailItemVirtualization(findings)
            ValidateSplitViewKeyboardSplitter(findings)
            Return findings
        End Function

        Private Shared Sub ValidateMasterDetailItemVirtualization(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' The view is created and queried in one expression; only the boolean result is
                ' kept.
                If Not DRAVOLIOMasterDetailView.Create("Virtualization proof").HasBoundedMasterItemWindowForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "masterdetail",
                        "MasterDetail.ItemVirtualization",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "MasterDetailView did not preserve a bounded realized item window over the large source projection."))
                End If
            Catch ex As Exception
                ' The exception is logged with a tag naming this gate and the master-detail check,
                ' then reported under the same MasterDetail.ItemVirtualization id as a false
                ' result.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOMasterDetailSplitViewClosureGate.MasterDetail")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "masterdetail",
                    "MasterDetail.ItemVirtualization",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "MasterDetailView item virtualization proof threw during validation."))
            End Try
        End Sub

        Private Shared Sub ValidateSplitViewKeyboardSplitter(findings As List(Of DRAVOLIOCommercialReadinessFinding))
            Try
                ' Its failure message names bounded ratios, focused divider state and
                ' collapsed-state behavior as what this proof covers.
                If Not DRAVOLIOSplitView.Create("Keyboard splitter proof").HasKeyboardSplitterContractForTests() Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "splitview",
                        "SplitView.KeyboardSplitter",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "SplitView keyboard splitter contract did not preserve bounded ratios, focused divider state, and collapsed-state behavior."))
                End If
            Catch ex As Exception
                ' A throwing splitter proof still yields a SplitView.KeyboardSplitter error
                ' finding, so Passes turns false.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOMasterDetailSplitViewClosureGate.SplitView")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "splitview",
                    "SplitView.KeyboardSplitter",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "SplitView keyboard splitter proof threw during validation."))
            End Try
        End Sub

    End Class

End Namespace
