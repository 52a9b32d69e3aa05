' Builds a flat source of 10000 rows and checks that the tree grid keeps all of them while
' realizing only a small window at a time. Evaluate records a message for each failed check
' instead of stopping at the first, so one run reports every problem. Passes is True only when
' that list is empty. Snapshots are taken at the start, after scrolling a middle row into view and
' after selecting the last row, and each is checked against a nine-row capacity. Evaluate has no
' exception handler, so an exception from the grid reaches the caller of Passes or Evaluate.
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.DataBinding

Namespace Components
    Friend NotInheritable Class DRAVOLIOTreeGridLargeDataWindowingGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Return Evaluate().Count = 0
        End Function

        Friend Shared Function Evaluate() As IReadOnlyList(Of String)
            Dim failures As New List(Of String)()

            If Not DRAVOLIOTreeGridPolicy.HasLargeDataWindowingProofPath() Then
                failures.Add("TreeGrid large-data row-windowing proof path is missing.")
            End If

            ' Math.Max(1000, 10000) fixes the count at 10000, far above the nine-row capacity set
            ' below.
            Dim rowCount As Integer = Math.Max(1000, 10000)
            Dim sourceRows As New List(Of DRAVOLIOTreeGridSourceRow)(rowCount)
            For i As Integer = 0 To rowCount - 1
                Dim key As String = "node-" & i.ToString(CultureInfo.InvariantCulture)
                ' Keys run from node-0 to node-9999 with an empty parent key, so every row is a
                ' root. Values alternate between Ready for even i and Review for odd i.
                sourceRows.Add(New DRAVOLIOTreeGridSourceRow(key, "Node " & i.ToString(CultureInfo.InvariantCulture), New String() {If(i Mod 2 = 0, "Ready", "Review")}, String.Empty, True))
            Next

            Dim observable As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(sourceRows, Function(item As Object) DirectCast(item, DRAVOLIOTreeGridSourceRow).Key)
            Dim grid As DRAVOLIOTreeGrid = DRAVOLIOTreeGrid.Create("Large tree")
            grid.AddColumn("state", "State", 1.0F)
            ' Capacity is set before binding, so even the first snapshot is taken under the
            ' nine-row limit.
            grid.SetDiagnosticRowViewportCapacity(9)
            grid.SetItemsSource(observable, NameOf(DRAVOLIOTreeGridLargeDataWindowingGate))

            If grid.RowCount <> rowCount Then
                failures.Add("TreeGrid did not retain the full large source row count.")
            End If

            ' With only root rows, the visible projection must equal the full count of 10000.
            If grid.VisibleRowCount <> rowCount Then
                failures.Add("TreeGrid visible projection did not expose all expanded large-source rows.")
            End If

            Dim initialWindow As DRAVOLIOTreeGridRowWindowSnapshot = grid.CreateRowWindowSnapshot()
            If initialWindow.TotalVisibleRows <> rowCount Then
                failures.Add("Initial row-window total does not match the large source row count.")
            End If

            If Not initialWindow.IsBounded Then
                failures.Add("Initial row-window realizes more rows than requested capacity.")
            End If

            If initialWindow.RealizedRowCount > 9 Then
                failures.Add("Initial row-window exceeds TreeGrid MaxVisibleRows.")
            End If

            ' With 9 realized rows against 10000 visible ones, the window is required to report
            ' itself as partial.
            If Not initialWindow.CoversPartialVisibleSet Then
                failures.Add("Initial row-window should cover only a partial visible set for large sources.")
            End If

            If Not initialWindow.ContainsKey("node-0") Then
                failures.Add("Initial row-window does not contain the first stable key.")
            End If

            ' Integer division gives 10000 \ 2 = 5000, so the middle key is node-5000.
            Dim middleIndex As Integer = rowCount \ 2
            Dim middleKey As String = "node-" & middleIndex.ToString(CultureInfo.InvariantCulture)
            If Not grid.EnsureRowVisible(middleKey) Then
                failures.Add("TreeGrid could not ensure a middle large-source row visible.")
            End If

            Dim middleWindow As DRAVOLIOTreeGridRowWindowSnapshot = grid.CreateRowWindowSnapshot()
            If Not middleWindow.ContainsKey(middleKey) Then
                failures.Add("Middle row was not realized after EnsureRowVisible.")
            End If

            If Not middleWindow.IsBounded Then
                failures.Add("Middle row-window realizes more rows than requested capacity.")
            End If

            Dim finalKey As String = "node-" & (rowCount - 1).ToString(CultureInfo.InvariantCulture)
            ' Selecting node-9999 must also move the window: that row must be realized and
            ' FirstRowIndex must be above 0.
            If Not grid.SelectRow(finalKey) Then
                failures.Add("TreeGrid could not select the final large-source row.")
            End If

            Dim finalWindow As DRAVOLIOTreeGridRowWindowSnapshot = grid.CreateRowWindowSnapshot()
            If Not finalWindow.ContainsKey(finalKey) Then
                failures.Add("Final selected row was not realized in the bounded window.")
            End If

            If finalWindow.RealizedRowCount > 9 Then
                failures.Add("Final row-window exceeds TreeGrid MaxVisibleRows.")
            End If

            If finalWindow.FirstRowIndex <= 0 Then
                failures.Add("Final row-window did not scroll away from the first row.")
            End If

            ' The helper is given the same figures the snapshots were checked against: 10000 total
            ' rows and capacity 9.
            If Not grid.HasBoundedRowWindow(rowCount, 9) Then
                failures.Add("Bounded row-window helper did not recognize the large-source proof.")
            End If

            Return failures
        End Function

    End Class
End Namespace
