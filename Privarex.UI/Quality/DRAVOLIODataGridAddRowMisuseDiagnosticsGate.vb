Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics

Namespace Quality
''' <summary>
''' Verifies that the app-level single-row AddRow misuse diagnostic remains explicitly owned by the application query layer.
''' </summary>
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506", Justification:="Regression probe intentionally keeps related app-level misuse scenarios together.")>
Friend NotInheritable Class DRAVOLIODataGridAddRowMisuseDiagnosticsGate
    ''' <summary>
    ''' Only shared members are used, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the four probes in order and returns True only if all pass; AndAlso stops at the first
    ''' False, so later probes are skipped. Each probe builds its own grid and view, so no state
    ''' carries between them.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return RunProbe(AddressOf ProbeRepeatedDataViewAddRowProducesReadinessDiagnostic) AndAlso
               RunProbe(AddressOf ProbeGridBeginUpdateSuppressesMisuseDiagnosticAndCoalescesChanged) AndAlso
               RunProbe(AddressOf ProbeBulkAddRowsSuppressesMisuseDiagnosticAndCoalescesChanged) AndAlso
               RunProbe(AddressOf ProbeLoadRowsResetsPriorMisuseDiagnostic)
    End Function

    ''' <summary>
    ''' An exception from a probe is handed to DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly and
    ''' counted as a failure, so Passes returns False instead of throwing.
    ''' </summary>
    Private Shared Function RunProbe(ByVal probe As Func(Of Boolean)) As Boolean
        Try
            Return probe.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODataGridAddRowMisuseDiagnosticsGate", "RunProbe")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds 1040 rows one at a time with no deferral, then attaches the view. The view must set the
    ''' storm flag, count at least 1024 undeferred single adds and raise Changed once per row (1040
    ''' times), and the grid report must hold the warning.
    ''' </summary>
    Private Shared Function ProbeRepeatedDataViewAddRowProducesReadinessDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")
        Dim changedCount As Integer = 0
        ' Subscribed before any row is added, so every Changed raised by AddRow is counted.
        AddHandler view.Changed, Sub(sender As Object, e As EventArgs)
            changedCount += 1
        End Sub

        Dim rowCount As Integer = MisuseProbeRowCount()
        For index As Integer = 0 To rowCount - 1
            view.AddRow(New Object() {"Row " & index.ToString(System.Globalization.CultureInfo.InvariantCulture)})
        Next

        ' The view is attached only after the rows are in, so the report must pick up a diagnostic
        ' the view already recorded.
        grid.SetDataView(view)
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return view.HasAddRowStormDiagnostic AndAlso
               view.SingleAddRowWithoutDeferCount >= 1024 AndAlso
               changedCount = rowCount AndAlso
               HasAddRowMisuseFinding(report)
    End Function

    ''' <summary>
    ''' Makes the same 1040 single AddRow calls through the grid inside BeginUpdate. Expects every
    ''' row present, exactly one Changed for the whole block, and no storm flag, counter or report
    ''' finding.
    ''' </summary>
    Private Shared Function ProbeGridBeginUpdateSuppressesMisuseDiagnosticAndCoalescesChanged() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        grid.AddColumn("Name", "Name")
        Dim changedCount As Integer = 0
        AddHandler grid.DataView.Changed, Sub(sender As Object, e As EventArgs)
            changedCount += 1
        End Sub

        Using grid.BeginUpdate()
            Dim rowCount As Integer = MisuseProbeRowCount()
            For index As Integer = 0 To rowCount - 1
                grid.AddRow(New Object() {"Row " & index.ToString(System.Globalization.CultureInfo.InvariantCulture)})
            Next
        End Using

        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()
        Return grid.DataView.Rows.Count = MisuseProbeRowCount() AndAlso
               changedCount = 1 AndAlso
               Not grid.DataView.HasAddRowStormDiagnostic AndAlso
               grid.DataView.SingleAddRowWithoutDeferCount = 0 AndAlso
               Not HasAddRowMisuseFinding(report)
    End Function

    Private Shared Function ProbeBulkAddRowsSuppressesMisuseDiagnosticAndCoalescesChanged() As Boolean
        Dim view As New DRAVOLIODataView()
        view.AddColumn("Name", "Name")
        Dim changedCount As Integer = 0
        AddHandler view.Changed, Sub(sender As Object, e As EventArgs)
            changedCount += 1
        End Sub

        ' One AddRows call with 1040 rows must raise Changed once and leave the single-add counter
        ' at zero.
        view.AddRows(CreateValueRows(MisuseProbeRowCount()))

        Return view.Rows.Count = MisuseProbeRowCount() AndAlso
               changedCount = 1 AndAlso
               Not view.HasAddRowStormDiagnostic AndAlso
               view.SingleAddRowWithoutDeferCount = 0
    End Function

    ''' <summary>
    ''' Builds a storm first and returns False if the flag is missing, since the reset check would
    ''' then prove nothing. LoadRows with 8 rows must leave exactly 8 rows (not 1048) and clear the
    ''' flag, the counter and the finding.
    ''' </summary>
    Private Shared Function ProbeLoadRowsResetsPriorMisuseDiagnostic() As Boolean
        Dim grid As New DRAVOLIODataGrid()
        grid.AddColumn("Name", "Name")

        For index As Integer = 0 To MisuseProbeRowCount() - 1
            grid.AddRow(New Object() {"Storm " & index.ToString(System.Globalization.CultureInfo.InvariantCulture)})
        Next
        If Not grid.DataView.HasAddRowStormDiagnostic Then Return False

        grid.LoadRows(CreateValueRows(8))
        Dim report As DRAVOLIODataGridReadinessReport = grid.CreateReadinessReport()

        Return grid.DataView.Rows.Count = 8 AndAlso
               Not grid.DataView.HasAddRowStormDiagnostic AndAlso
               grid.DataView.SingleAddRowWithoutDeferCount = 0 AndAlso
               Not HasAddRowMisuseFinding(report)
    End Function

    ''' <summary>
    ''' 1040 is 16 above the 1024 that the first probe requires of SingleAddRowWithoutDeferCount.
    ''' </summary>
    Private Shared Function MisuseProbeRowCount() As Integer
        Return 1040
    End Function

    ''' <summary>
    ''' Gives one single-column row per index, "Row 0" to "Row n-1". Math.Max keeps the capacity
    ''' valid for a negative count, which yields an empty list.
    ''' </summary>
    Private Shared Function CreateValueRows(ByVal rowCount As Integer) As List(Of Object())
        Dim rows As New List(Of Object())(Math.Max(0, rowCount))
        For index As Integer = 0 To rowCount - 1
            rows.Add(New Object() {"Row " & index.ToString(System.Globalization.CultureInfo.InvariantCulture)})
        Next
        Return rows
    End Function

    ''' <summary>
    ''' A null report or null Findings counts as no finding. Otherwise a non-null finding must match
    ''' the code exactly (ordinal) and be a Warning, so the same code at another severity does not
    ''' count.
    ''' </summary>
    Private Shared Function HasAddRowMisuseFinding(ByVal report As DRAVOLIODataGridReadinessReport) As Boolean
        If report Is Nothing OrElse report.Findings Is Nothing Then Return False

        Return report.Findings.Any(Function(finding As DRAVOLIODataGridReadinessFinding) _
            finding IsNot Nothing AndAlso
            String.Equals(finding.Code, "DRAVOLIODataGrid.AddRowStormDiagnostic", StringComparison.Ordinal) AndAlso
            finding.Severity = DRAVOLIODataGridFindingSeverity.Warning)
    End Function
End Class
End Namespace
