Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality
''' <summary>
''' Verifies that malformed cell values in typed query operations surface as readiness diagnostics.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506", Justification:="Regression probe intentionally keeps related app-level conversion diagnostic scenarios together.")>
Friend NotInheritable Class DRAVOLIODataGridMalformedValueDiagnosticsGate
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Seven probes run in order and stop at the first failure. Six each expect one specific kind
    ''' of conversion failure; the last expects none at all.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return RunProbe(AddressOf ProbeFilterNumericFailureProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeFilterDateFailureProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeSortNumericFailureProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeSortDateFailureProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeSummaryNumericFailureProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbeSummaryDateFailureProducesDiagnostic) AndAlso
               RunProbe(AddressOf ProbePlainStringColumnsDoNotProduceConversionNoise)
    End Function

    ''' <summary>
    ''' An exception from a probe is handed to the silencer and turned into False, so Passes never
    ''' throws.
    ''' </summary>
    Private Shared Function RunProbe(ByVal probe As Func(Of Boolean)) As Boolean
        Try
            Return probe.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODataGridMalformedValueDiagnosticsGate", "RunProbe")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Decimal column holds one string that cannot be read as a number. The filter "Amount&gt;5"
    ''' keeps 10 and 30, so 2 rows are visible and the bad row is left out. A numeric filter failure
    ''' must be counted, no date failure, and the filter conversion Warning must be reported.
    ''' </summary>
    Private Shared Function ProbeFilterNumericFailureProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        ' Setting ValueTypeCode makes the column typed. The probes rely on typed columns for
        ' conversion counts; the untyped column in the last probe must count none.
        view.AddColumn("Amount", "Amount").ValueTypeCode = TypeCode.Decimal
        view.AddRows(New Object()() {
            New Object() {CObj(CDec(10))},
            New Object() {CObj("not-a-number")},
            New Object() {CObj(CDec(30))}})
        view.SetFilterText("Amount>5")
        grid.SetDataView(view)

        Dim visibleCount As Integer = view.VisibleRowCount
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return visibleCount = 2 AndAlso
               view.FilterNumericConversionFailureCount > 0 AndAlso
               view.FilterDateConversionFailureCount = 0 AndAlso
               HasFinding(report, "DRAVOLIODataGrid.FilterConversionDiagnostics")
    End Function

    ''' <summary>
    ''' The column holds 1 Jan, 3 Jan and one unparsable string, filtered with "Due&gt;" 2 Jan. Only
    ''' 3 Jan passes, so 1 row is visible, and a date failure, but no numeric one, must be counted.
    ''' </summary>
    Private Shared Function ProbeFilterDateFailureProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Due", "Due").ValueTypeCode = TypeCode.DateTime
        view.AddRows(New Object()() {
            New Object() {CObj(New Date(2026, 1, 1))},
            New Object() {CObj("not-a-date")},
            New Object() {CObj(New Date(2026, 1, 3))}})
        ' The threshold is formatted as a short date ("d") with the view's own format culture, so
        ' the filter text follows the view's culture snapshot rather than the thread culture.
        Dim threshold As String = New Date(2026, 1, 2).ToString("d", view.CultureSnapshot.FormatCulture)
        view.SetFilterText("Due>" & threshold)
        grid.SetDataView(view)

        Dim visibleCount As Integer = view.VisibleRowCount
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return visibleCount = 1 AndAlso
               view.FilterDateConversionFailureCount > 0 AndAlso
               view.FilterNumericConversionFailureCount = 0 AndAlso
               HasFinding(report, "DRAVOLIODataGrid.FilterConversionDiagnostics")
    End Function

    ''' <summary>
    ''' Sorting removes no rows, so all 3 stay visible. The string "broken" must count as a numeric
    ''' sort failure with no date failure, and the sort conversion Warning must be reported.
    ''' </summary>
    Private Shared Function ProbeSortNumericFailureProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Amount", "Amount").ValueTypeCode = TypeCode.Decimal
        view.AddRows(New Object()() {
            New Object() {CObj(CDec(10))},
            New Object() {CObj("broken")},
            New Object() {CObj(CDec(30))}})
        view.SortByColumn("Amount", DRAVOLIODataGridSortDirection.Ascending)
        grid.SetDataView(view)

        Dim rowCount As Integer = view.VisibleRowCount
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return rowCount = 3 AndAlso
               view.SortNumericConversionFailureCount > 0 AndAlso
               view.SortDateConversionFailureCount = 0 AndAlso
               HasFinding(report, "DRAVOLIODataGrid.SortConversionDiagnostics")
    End Function

    ''' <summary>
    ''' Same check for a DateTime column: all 3 rows stay, and "broken-date" must count as a date
    ''' sort failure only.
    ''' </summary>
    Private Shared Function ProbeSortDateFailureProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Due", "Due").ValueTypeCode = TypeCode.DateTime
        view.AddRows(New Object()() {
            New Object() {CObj(New Date(2026, 1, 1))},
            New Object() {CObj("broken-date")},
            New Object() {CObj(New Date(2026, 1, 3))}})
        view.SortByColumn("Due", DRAVOLIODataGridSortDirection.Ascending)
        grid.SetDataView(view)

        Dim rowCount As Integer = view.VisibleRowCount
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return rowCount = 3 AndAlso
               view.SortDateConversionFailureCount > 0 AndAlso
               view.SortNumericConversionFailureCount = 0 AndAlso
               HasFinding(report, "DRAVOLIODataGrid.SortConversionDiagnostics")
    End Function

    ''' <summary>
    ''' Always mode is set before the view is attached, so the summary is prepared even for three
    ''' rows. The malformed Amount must show up as a numeric summary failure, with no date failure,
    ''' and the summary conversion Warning must be reported.
    ''' </summary>
    Private Shared Function ProbeSummaryNumericFailureProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Amount", "Amount").ValueTypeCode = TypeCode.Decimal
        view.AddRows(New Object()() {
            New Object() {CObj(CDec(10))},
            New Object() {CObj("not-a-number")},
            New Object() {CObj(CDec(30))}})
        grid.SummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Always
        grid.SetDataView(view)

        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return view.SummaryNumericConversionFailureCount > 0 AndAlso
               view.SummaryDateConversionFailureCount = 0 AndAlso
               HasFinding(report, "DRAVOLIODataGrid.SummaryConversionDiagnostics")
    End Function

    ''' <summary>
    ''' The extra plain Name column must add no numeric failures. Only the bad Due value counts, as
    ''' a date summary failure.
    ''' </summary>
    Private Shared Function ProbeSummaryDateFailureProducesDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")
        view.AddColumn("Due", "Due").ValueTypeCode = TypeCode.DateTime
        view.AddRows(New Object()() {
            New Object() {CObj("A"), CObj(New Date(2026, 1, 1))},
            New Object() {CObj("B"), CObj("not-a-date")},
            New Object() {CObj("C"), CObj(New Date(2026, 1, 3))}})
        grid.SummaryFooterMode = DRAVOLIODataGridSummaryFooterMode.Always
        grid.SetDataView(view)

        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return view.SummaryDateConversionFailureCount > 0 AndAlso
               view.SummaryNumericConversionFailureCount = 0 AndAlso
               HasFinding(report, "DRAVOLIODataGrid.SummaryConversionDiagnostics")
    End Function

    ''' <summary>
    ''' A filter and a sort on an untyped string column must give a total of zero conversion
    ''' failures and none of the three findings. The row count is only required to be non-negative,
    ''' so which names "Name&gt;a" keeps is not tested.
    ''' </summary>
    Private Shared Function ProbePlainStringColumnsDoNotProduceConversionNoise() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")
        view.AddRows(New Object()() {
            New Object() {CObj("Alpha")},
            New Object() {CObj("Beta")},
            New Object() {CObj("Gamma")}})
        view.SetFilterText("Name>a")
        view.SortByColumn("Name", DRAVOLIODataGridSortDirection.Ascending)
        grid.SetDataView(view)

        Dim rowCount As Integer = view.VisibleRowCount
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return rowCount >= 0 AndAlso
               view.TotalConversionFailureCount = 0 AndAlso
               Not HasFinding(report, "DRAVOLIODataGrid.FilterConversionDiagnostics") AndAlso
               Not HasFinding(report, "DRAVOLIODataGrid.SortConversionDiagnostics") AndAlso
               Not HasFinding(report, "DRAVOLIODataGrid.SummaryConversionDiagnostics")
    End Function

    ''' <summary>
    ''' A null report counts as no finding. A match needs the exact code (ordinal comparison) and
    ''' Warning severity.
    ''' </summary>
    Private Shared Function HasFinding(ByVal report As DRAVOLIODataGridReadinessReport, ByVal code As String) As Boolean
        Return report IsNot Nothing AndAlso
               report.Findings.Any(Function(finding As DRAVOLIODataGridReadinessFinding) _
                   finding IsNot Nothing AndAlso
                   String.Equals(finding.Code, code, StringComparison.Ordinal) AndAlso
                   finding.Severity = DRAVOLIODataGridFindingSeverity.Warning)
    End Function
End Class
End Namespace
