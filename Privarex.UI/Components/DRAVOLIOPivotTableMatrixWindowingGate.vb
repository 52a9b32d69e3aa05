' Builds a synthetic 300 by 40 pivot source in which every cell holds 1 and binds it to a pivot
' table whose diagnostic viewport holds 9 rows by 5 columns. It then checks that counts and totals
' cover the whole matrix while each window snapshot realizes only a bounded slice. Evaluate
' gathers every failure message instead of stopping at the first one, and Passes is true only when
' that list is empty. The checks depend on their order: each EnsureCellVisible call moves the
' window and the selection that the next snapshot and selection checks read, so the middle-cell
' checks must run before the final-cell checks.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.DataBinding

Namespace Components
    Friend NotInheritable Class DRAVOLIOPivotTableMatrixWindowingGate

        ''' <summary>
        ''' The private constructor stops instances from being created, so the gate is used only
        ''' through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call reruns the whole evaluation, including building all 12,000 records, so callers
        ''' that need both the result and the messages should call Evaluate once.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return Evaluate().Count = 0
        End Function

        ''' <summary>
        ''' There is no Try block here, so an exception thrown by the pivot goes to the caller of
        ''' Evaluate or Passes instead of becoming a failure message.
        ''' </summary>
        Friend Shared Function Evaluate() As IReadOnlyList(Of String)
            Dim failures As New List(Of String)

            ' A missing policy path is recorded, but the data checks still run, so one call
            ' reports every failure at once.
            If Not DRAVOLIOPivotTablePolicy.HasMatrixWindowingProofPath() Then
                failures.Add("Pivot matrix-windowing proof path is missing.")
            End If

            Const rowCount As Integer = 300
            Const columnCount As Integer = 40
            ' 300 × 40 = 12,000 cells. Because each cell gets exactly one record with value 1,
            ' this is also the expected grand total.
            Const totalCellCount As Integer = rowCount * columnCount

            ' The list is sized up front to exactly one record per cell, so it never grows while
            ' filling.
            Dim sourceRecords As New List(Of Object)(totalCellCount)
            For rowIndex As Integer = 0 To rowCount - 1
                Dim rowKey As String = BuildRowKey(rowIndex)
                For columnIndex As Integer = 0 To columnCount - 1
                    Dim columnKey As String = BuildColumnKey(columnIndex)
                    ' Each row and column key pair occurs once, so every Sum cell is 1, every row
                    ' total is 40 and every column total is 300.
                    sourceRecords.Add(DRAVOLIOPivotSourceRecord.Create(rowKey, columnKey, Decimal.One, "row", "column", "value"))
                Next
            Next

            ' ResolveProbeKey turns each record into a distinct "row-N:column-M" key, because no
            ' two records share a row and column pair.
            Dim source As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(sourceRecords, AddressOf ResolveProbeKey)
            Dim definition As DRAVOLIOPivotSourceDefinition = DRAVOLIOPivotSourceDefinition.Create("row", "column", "value", DRAVOLIOPivotAggregateKind.Sum)
            Dim pivot As DRAVOLIOPivotTable = DRAVOLIOPivotTable.Create("Large Pivot Matrix")
            ' The literals 9 and 5 appear again in the realized-count checks and in
            ' HasBoundedMatrixWindow, so changing a capacity here means changing those too.
            pivot.SetDiagnosticRowViewportCapacity(9)
            pivot.SetDiagnosticColumnViewportCapacity(5)
            pivot.SetPivotSource(source, definition, "DRAVOLIOPivotTableMatrixWindowingGate")

            If Not pivot.HasPivotSource Then failures.Add("PivotTable did not retain the large source link.")
            If pivot.PivotProjectionRevision < 0 Then failures.Add("Pivot source revision was not captured.")
            If pivot.RowCount <> rowCount Then failures.Add("PivotTable did not retain the full large-matrix row count.")
            If pivot.ColumnCount <> columnCount Then failures.Add("PivotTable did not retain the full large-matrix column count.")
            ' The corner cells row-0/column-0 and row-299/column-39 each come from one record, so
            ' both must sum to exactly 1.
            If pivot.GetCellValue(BuildRowKey(0), BuildColumnKey(0)) <> 1D Then failures.Add("First projected cell value is incorrect.")
            If pivot.GetCellValue(BuildRowKey(rowCount - 1), BuildColumnKey(columnCount - 1)) <> 1D Then failures.Add("Final projected cell value is incorrect.")
            ' Row total is 40 × 1 = 40, column total is 300 × 1 = 300, and the grand total is
            ' 12,000.
            If pivot.GetRowTotal(BuildRowKey(0)) <> CDec(columnCount) Then failures.Add("First row total is incorrect for the large matrix.")
            If pivot.GetColumnTotal(BuildColumnKey(0)) <> CDec(rowCount) Then failures.Add("First column total is incorrect for the large matrix.")
            If pivot.GrandTotal <> CDec(totalCellCount) Then failures.Add("Grand total is incorrect for the large matrix.")

            Dim firstRowKey As String = BuildRowKey(0)
            Dim firstColumnKey As String = BuildColumnKey(0)
            ' Every snapshot in this gate is taken with the same (0, 0) arguments. The later
            ' checks expect the window to have moved, so they rely on the pivot's own scroll state
            ' set by EnsureCellVisible.
            Dim initialWindow As DRAVOLIOPivotMatrixWindowSnapshot = pivot.CreateMatrixWindowSnapshot(0, 0)
            If initialWindow.TotalRows <> rowCount Then failures.Add("Initial matrix-window row total does not match the large matrix.")
            If initialWindow.TotalColumns <> columnCount Then failures.Add("Initial matrix-window column total does not match the large matrix.")
            If initialWindow.TotalCellCount <> totalCellCount Then failures.Add("Initial matrix-window cell total does not match the large matrix.")
            If Not initialWindow.IsBounded Then failures.Add("Initial matrix-window realizes more cells than requested capacity.")
            If initialWindow.RealizedRowCount > 9 Then failures.Add("Initial matrix-window exceeds MaxVisibleRows.")
            If initialWindow.RealizedColumnCount > 5 Then failures.Add("Initial matrix-window exceeds MaxVisibleColumns.")
            ' At most 9 × 5 = 45 cells may be realized.
            If initialWindow.RealizedCellCount > (9 * 5) Then failures.Add("Initial matrix-window exceeds bounded cell capacity.")
            ' 45 realizable cells against 12,000 total means the window must report that it covers
            ' only part of the matrix.
            If Not initialWindow.CoversPartialMatrix Then failures.Add("Initial matrix-window should cover only a partial matrix for large sources.")
            If Not initialWindow.ContainsCell(firstRowKey, firstColumnKey) Then failures.Add("Initial matrix-window does not contain the first stable cell coordinate.")
            ' The count from the key helper must match the snapshot's count for the same (0, 0)
            ' arguments, so the two stay consistent.
            If pivot.GetRealizedCellKeys(0, 0).Count <> initialWindow.RealizedCellCount Then failures.Add("Realized cell-key helper does not match the window snapshot.")

            ' Integer division gives indexes 150 and 20, so the target cell is row-150/column-20.
            Dim middleRowIndex As Integer = rowCount \ 2
            Dim middleColumnIndex As Integer = columnCount \ 2
            Dim middleRowKey As String = BuildRowKey(middleRowIndex)
            Dim middleColumnKey As String = BuildColumnKey(middleColumnIndex)

            ' EnsureCellVisible must bring the cell into the window and also select it, as the
            ' selection check below requires.
            If Not pivot.EnsureCellVisible(middleRowKey, middleColumnKey) Then failures.Add("PivotTable could not ensure a middle large-matrix cell visible.")
            Dim middleWindow As DRAVOLIOPivotMatrixWindowSnapshot = pivot.CreateMatrixWindowSnapshot(0, 0)
            If Not middleWindow.ContainsCell(middleRowKey, middleColumnKey) Then failures.Add("Middle cell was not realized after EnsureCellVisible.")
            If Not middleWindow.IsBounded Then failures.Add("Middle matrix-window realizes more cells than requested capacity.")
            If pivot.SelectedRowKey <> middleRowKey OrElse pivot.SelectedColumnKey <> middleColumnKey Then failures.Add("Middle-cell selection was not retained.")

            ' The last cell is row-299/column-39, the far corner away from the initial window.
            Dim finalRowKey As String = BuildRowKey(rowCount - 1)
            Dim finalColumnKey As String = BuildColumnKey(columnCount - 1)
            If Not pivot.EnsureCellVisible(finalRowKey, finalColumnKey) Then failures.Add("PivotTable could not ensure the final large-matrix cell visible.")
            Dim finalWindow As DRAVOLIOPivotMatrixWindowSnapshot = pivot.CreateMatrixWindowSnapshot(0, 0)
            If Not finalWindow.ContainsCell(finalRowKey, finalColumnKey) Then failures.Add("Final cell was not realized in the bounded window.")
            If finalWindow.RealizedRowCount > 9 Then failures.Add("Final matrix-window exceeds MaxVisibleRows.")
            If finalWindow.RealizedColumnCount > 5 Then failures.Add("Final matrix-window exceeds MaxVisibleColumns.")
            If finalWindow.RealizedCellCount > (9 * 5) Then failures.Add("Final matrix-window exceeds bounded cell capacity.")
            ' Once the far corner is realized, the window must start past the first row and the
            ' first column, proving it scrolled rather than growing.
            If finalWindow.FirstRowIndex <= 0 Then failures.Add("Final matrix-window did not scroll away from the first row.")
            If finalWindow.FirstColumnIndex <= 0 Then failures.Add("Final matrix-window did not scroll away from the first column.")
            If pivot.SelectedRowKey <> finalRowKey OrElse pivot.SelectedColumnKey <> finalColumnKey Then failures.Add("Final-cell selection was not retained.")
            ' The source is not changed after binding, so the snapshot's revision must equal the
            ' pivot's current projection revision.
            If pivot.PivotProjectionRevision <> finalWindow.ProjectionRevision Then failures.Add("Window snapshot projection revision does not match the PivotTable source revision.")
            ' The helper gets the same total cell count and capacities that were used to build and
            ' configure the pivot.
            If Not pivot.HasBoundedMatrixWindow(totalCellCount, 9, 5) Then failures.Add("Bounded matrix-window helper did not recognize the large-matrix proof.")

            Return failures
        End Function

        ''' <summary>
        ''' Invariant culture keeps the digits independent of the current culture, so index 7 always
        ''' gives "row-7". The same key is rebuilt later to look up cells.
        ''' </summary>
        Private Shared Function BuildRowKey(rowIndex As Integer) As String
            Return "row-" & rowIndex.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function BuildColumnKey(columnIndex As Integer) As String
            Return "column-" & columnIndex.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Items that are not source records get an empty key. TryGetField results are ignored, and
        ''' a missing field stays Nothing, which Convert.ToString turns into an empty string. For
        ''' example, row-3 and column-5 give "row-3:column-5".
        ''' </summary>
        Private Shared Function ResolveProbeKey(item As Object) As String
            Dim record As DRAVOLIOPivotSourceRecord = TryCast(item, DRAVOLIOPivotSourceRecord)
            If record Is Nothing Then Return String.Empty

            Dim rowKey As Object = Nothing
            Dim columnKey As Object = Nothing
            record.TryGetField("row", rowKey)
            record.TryGetField("column", columnKey)

            Return Convert.ToString(rowKey, CultureInfo.InvariantCulture) & ":" & Convert.ToString(columnKey, CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
