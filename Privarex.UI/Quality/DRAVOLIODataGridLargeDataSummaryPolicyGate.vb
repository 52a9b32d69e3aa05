Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality
''' <summary>
''' Verifies that large-data summary work requires explicit consumer policy.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506", Justification:="Regression probe intentionally keeps related large-data summary policy scenarios together.")>
Friend NotInheritable Class DRAVOLIODataGridLargeDataSummaryPolicyGate
    ''' <summary>
    ''' Row count for CreateLargeView. 100000 is far above the 5000 row limit that every probe here
    ''' passes, so Automatic mode is always over the limit.
    ''' </summary>
    Private Const LargeRowCount As Integer = 100000

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Six probes run in order; AndAlso stops at the first False, so later probes are skipped.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return RunProbe(AddressOf ProbeSummaryAdmissionPolicyOwnsLargeDataDecision) AndAlso
               RunProbe(AddressOf ProbeDataViewRefreshDoesNotPrepareSummary) AndAlso
               RunProbe(AddressOf ProbeAutomaticLargeDataSkipProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeAlwaysModeExplicitlyPreparesSummary) AndAlso
               RunProbe(AddressOf ProbeAddRowLoopProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeBulkRowsDoNotProduceAddRowDiagnostic)
    End Function

    ''' <summary>
    ''' An exception from a probe is handed to the silencer and counted as a failure rather than
    ''' thrown.
    ''' </summary>
    Private Shared Function RunProbe(ByVal probe As Func(Of Boolean)) As Boolean
        Try
            Return probe.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODataGridLargeDataSummaryPolicyGate", "RunProbe")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls the policy directly with one view and a 5000 limit under each mode. Automatic must
    ''' refuse, set AutomaticPreparationSkipped and give "AutomaticLargeDataSkipped". Always must
    ''' prepare with "ExplicitAlways". Disabled must refuse without marking an automatic skip,
    ''' giving "Disabled".
    ''' </summary>
    Private Shared Function ProbeSummaryAdmissionPolicyOwnsLargeDataDecision() As Boolean
        Dim view As DRAVOLIODataView = CreateLargeView()
        Dim automatic As DRAVOLIODataGridSummaryPreparationDecision =
            DRAVOLIODataGridSummaryPreparationPolicy.Evaluate(view, DRAVOLIODataGridSummaryFooterMode.Automatic, 5000)
        Dim explicitAlways As DRAVOLIODataGridSummaryPreparationDecision =
            DRAVOLIODataGridSummaryPreparationPolicy.Evaluate(view, DRAVOLIODataGridSummaryFooterMode.Always, 5000)
        Dim disabled As DRAVOLIODataGridSummaryPreparationDecision =
            DRAVOLIODataGridSummaryPreparationPolicy.Evaluate(view, DRAVOLIODataGridSummaryFooterMode.Disabled, 5000)

        Return Not automatic.ShouldPrepare AndAlso
               automatic.AutomaticPreparationSkipped AndAlso
               String.Equals(automatic.ReasonCode, "AutomaticLargeDataSkipped", StringComparison.Ordinal) AndAlso
               explicitAlways.ShouldPrepare AndAlso
               Not explicitAlways.AutomaticPreparationSkipped AndAlso
               String.Equals(explicitAlways.ReasonCode, "ExplicitAlways", StringComparison.Ordinal) AndAlso
               Not disabled.ShouldPrepare AndAlso
               Not disabled.AutomaticPreparationSkipped AndAlso
               String.Equals(disabled.ReasonCode, "Disabled", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The preparation counter is read before Refresh and must be unchanged after it, while all
    ''' 100000 rows stay visible. A refresh of the view alone must therefore not prepare a summary.
    ''' </summary>
    Private Shared Function ProbeDataViewRefreshDoesNotPrepareSummary() As Boolean
        Dim view As DRAVOLIODataView = CreateLargeView()
        Dim preparationCount As Long = view.SummaryPreparationCount

        view.Refresh()

        Return view.VisibleRowCount = LargeRowCount AndAlso
               view.SummaryPreparationCount = preparationCount
    End Function

    ''' <summary>
    ''' Automatic mode and a 5000 limit are in place before the 100000-row view is attached. The
    ''' attach must leave the preparation count unchanged and set both skip diagnostics and the
    ''' reason code. The report must hold a Warning whose message contains that reason code.
    ''' </summary>
    Private Shared Function ProbeAutomaticLargeDataSkipProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As DRAVOLIODataView = CreateLargeView()
        Dim preparationCount As Long = view.SummaryPreparationCount

        ' Mode and limit are set before SetDataView, so the attach happens under these settings.
        grid.SummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Automatic
        grid.SummaryAutoPreparationRowLimit = 5000
        grid.SetDataView(view)
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return view.SummaryPreparationCount = preparationCount AndAlso
               grid.HasAutomaticSummarySkipDiagnostic AndAlso
               grid.HasAutomaticSummaryFooterUiDiagnostic AndAlso
               String.Equals(grid.SummaryPreparationPolicyReasonCode, "AutomaticLargeDataSkipped", StringComparison.Ordinal) AndAlso
               report.Findings.Any(Function(finding As DRAVOLIODataGridReadinessFinding) _
                   finding IsNot Nothing AndAlso
                   String.Equals(finding.Code, "DRAVOLIODataGrid.SummaryAutomaticLimitSkipped", StringComparison.Ordinal) AndAlso
                   finding.Severity = DRAVOLIODataGridFindingSeverity.Warning AndAlso
                   finding.Message.IndexOf("AutomaticLargeDataSkipped", StringComparison.Ordinal) >= 0)
    End Function

    ''' <summary>
    ''' Starts in Automatic mode, where the summary is skipped, then switches to Always. That
    ''' property change alone must raise the preparation count, clear both skip diagnostics and
    ''' change the reason code to "ExplicitAlways".
    ''' </summary>
    Private Shared Function ProbeAlwaysModeExplicitlyPreparesSummary() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As DRAVOLIODataView = CreateLargeView()

        grid.SummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Automatic
        grid.SummaryAutoPreparationRowLimit = 5000
        grid.SetDataView(view)
        ' The baseline is taken after the automatic skip, so any increase can only come from the
        ' switch to Always.
        Dim automaticPreparationCount As Long = view.SummaryPreparationCount

        grid.SummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Always

        Return view.SummaryPreparationCount > automaticPreparationCount AndAlso
               Not grid.HasAutomaticSummarySkipDiagnostic AndAlso
               Not grid.HasAutomaticSummaryFooterUiDiagnostic AndAlso
               String.Equals(grid.SummaryPreparationPolicyReasonCode, "ExplicitAlways", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' 10000 single AddRow calls on the view before it is attached must set the storm flag and put
    ''' a Warning finding in the grid's report.
    ''' </summary>
    Private Shared Function ProbeAddRowLoopProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")

        For rowIndex As Integer = 0 To 9999
            view.AddRow(New Object() {"Row " & rowIndex.ToString(System.Globalization.CultureInfo.InvariantCulture)})
        Next

        grid.SetDataView(view)
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return view.HasAddRowStormDiagnostic AndAlso
               report.Findings.Any(Function(finding As DRAVOLIODataGridReadinessFinding) _
                   finding IsNot Nothing AndAlso
                   String.Equals(finding.Code, "DRAVOLIODataGrid.AddRowStormDiagnostic", StringComparison.Ordinal) AndAlso
                   finding.Severity = DRAVOLIODataGridFindingSeverity.Warning)
    End Function

    ''' <summary>
    ''' The same 10000 rows added in one AddRows call must leave the storm flag off and the
    ''' single-add counter at zero.
    ''' </summary>
    Private Shared Function ProbeBulkRowsDoNotProduceAddRowDiagnostic() As Boolean
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")
        Dim rows As New List(Of Object())(10000)

        For rowIndex As Integer = 0 To 9999
            rows.Add(New Object() {CObj("Row " & rowIndex.ToString(System.Globalization.CultureInfo.InvariantCulture))})
        Next

        view.AddRows(rows)

        Return Not view.HasAddRowStormDiagnostic AndAlso
               view.SingleAddRowWithoutDeferCount = 0
    End Function

    ''' <summary>
    ''' Builds a two-column view of 100000 rows, each holding ("Row n", n), with one AddRows call,
    ''' so the setup itself triggers no AddRow storm.
    ''' </summary>
    Private Shared Function CreateLargeView() As DRAVOLIODataView
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")
        view.AddColumn("Amount", "Amount")
        Dim rows As New List(Of Object())(LargeRowCount)

        For rowIndex As Integer = 0 To LargeRowCount - 1
            rows.Add(New Object() {CObj("Row " & rowIndex.ToString(System.Globalization.CultureInfo.InvariantCulture)), CObj(rowIndex)})
        Next

        view.AddRows(rows)
        Return view
    End Function
End Class
End Namespace
