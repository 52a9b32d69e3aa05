' Builds two small grids, selects a cell in one and a whole row in the other, and checks the
' accessibility snapshot each produces. The checks cover its role, a name that states the row
' count, the column and row entries, and which cell is reported as selected and focused. Passes
' runs the cell case first and stops at its first failure. Each case compares its snapshot field
' by field and returns False at the first mismatch.
Imports Privarex.UI.Components

Namespace Quality
Friend NotInheritable Class DRAVOLIODataGridAccessibilitySemanticsGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return CellSelectionSnapshotPasses() AndAlso
               RowSelectionSnapshotPasses()
    End Function

    Private Shared Function CellSelectionSnapshotPasses() As Boolean
        ' Rows are added out of name order and then sorted by name, so the snapshot is taken after
        ' a sort has reordered the view.
        Dim grid = New DRAVOLIODataGrid()
        grid.DataView.AddColumn("id", "Id").ValueTypeCode = TypeCode.Int32
        grid.DataView.AddColumn("name", "Name")
        grid.DataView.AddRow(2, "Beta")
        grid.DataView.AddRow(1, "Alpha")
        grid.DataView.SortByColumn("name", DRAVOLIODataGridSortDirection.Ascending)
        ' Row 0 and column 1 select the Name cell; row and column indices are zero-based here.
        grid.SelectedRowIndex = 0
        grid.SelectedColumnIndex = 1

        Dim snapshot = grid.CreateAccessibilitySnapshot()
        If snapshot Is Nothing Then
            Return False
        End If

        If snapshot.Role <> DRAVOLIODataGridAccessibilityRole.[Grid] Then
            Return False
        End If

        ' The grid's name must mention the row count, so two rows must read "2 rows" somewhere in
        ' it, ignoring case.
        If String.IsNullOrWhiteSpace(snapshot.Name) OrElse
           snapshot.Name.IndexOf("2 rows", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        If snapshot.RowCount <> 2 Then
            Return False
        End If

        If snapshot.ColumnCount <> 2 Then
            Return False
        End If

        If snapshot.Columns Is Nothing OrElse
           snapshot.Columns.Count <> 2 OrElse
           snapshot.Rows Is Nothing OrElse
           snapshot.Rows.Count <> 2 Then
            Return False
        End If

        If Not snapshot.HasSelection Then
            Return False
        End If

        ' Columns(1) is the Name column. With no column reordering, its data index and display
        ' index are both 1.
        Dim selectedColumn = snapshot.Columns(1)
        If selectedColumn.Role <> DRAVOLIODataGridAccessibilityRole.ColumnHeader Then
            Return False
        End If

        If selectedColumn.ColumnIndex <> 1 OrElse
           selectedColumn.DisplayColumnIndex <> 1 Then
            Return False
        End If

        If Not String.Equals(selectedColumn.HeaderText, "Name", StringComparison.Ordinal) Then
            Return False
        End If

        ' Accessible names are one-based while indices are zero-based, so column index 1 reads as
        ' "Column 2: Name".
        If Not String.Equals(selectedColumn.Name, "Column 2: Name", StringComparison.Ordinal) Then
            Return False
        End If

        ' The name sort must appear on the column header and, further down, on the selected cell.
        If selectedColumn.SortState <> DRAVOLIODataGridAccessibilitySortState.Ascending Then
            Return False
        End If

        If snapshot.SelectedCell Is Nothing Then
            Return False
        End If

        ' Cell selection must also yield a focused cell; only its focus flag is checked in this
        ' case, not its position.
        If snapshot.FocusedCell Is Nothing Then
            Return False
        End If

        If snapshot.SelectedCell.Role <> DRAVOLIODataGridAccessibilityRole.Cell Then
            Return False
        End If

        If snapshot.SelectedCell.RowIndex <> 0 OrElse
           snapshot.SelectedCell.ColumnIndex <> 1 Then
            Return False
        End If

        If snapshot.SelectedCell.DisplayColumnIndex <> 1 Then
            Return False
        End If

        If Not String.Equals(snapshot.SelectedCell.ColumnHeaderText, "Name", StringComparison.Ordinal) Then
            Return False
        End If

        ' Row index 0 reads as "Row 1", so the selected cell's name must contain "Row 1, Name";
        ' the rest of the name is not checked.
        If String.IsNullOrWhiteSpace(snapshot.SelectedCell.Name) OrElse
           snapshot.SelectedCell.Name.IndexOf("Row 1, Name", StringComparison.Ordinal) < 0 Then
            Return False
        End If

        If Not snapshot.SelectedCell.IsSelected Then
            Return False
        End If

        If Not snapshot.FocusedCell.IsFocused Then
            Return False
        End If

        If snapshot.SelectedCell.SortState <> DRAVOLIODataGridAccessibilitySortState.Ascending Then
            Return False
        End If

        Dim selectedRow = snapshot.Rows(0)
        If selectedRow.Role <> DRAVOLIODataGridAccessibilityRole.Row Then
            Return False
        End If

        If Not String.Equals(selectedRow.Name, "Row 1", StringComparison.Ordinal) Then
            Return False
        End If

        If Not selectedRow.IsSelected Then
            Return False
        End If

        If selectedRow.Cells Is Nothing OrElse selectedRow.Cells.Count <> 2 Then
            Return False
        End If

        ' Only the Name cell's role, text and name are checked, and its text just has to be
        ' non-empty rather than a specific value.
        If selectedRow.Cells(1).Role <> DRAVOLIODataGridAccessibilityRole.Cell Then
            Return False
        End If

        If selectedRow.Cells(1).Text.Length = 0 Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(selectedRow.Cells(1).Name) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rows are added in order with no sort, and SelectionMode is switched to Row before the second
    ''' row is selected.
    ''' </summary>
    Private Shared Function RowSelectionSnapshotPasses() As Boolean
        Dim grid = New DRAVOLIODataGrid()
        grid.DataView.AddColumn("id", "Id").ValueTypeCode = TypeCode.Int32
        grid.DataView.AddColumn("name", "Name")
        grid.DataView.AddRow(1, "Alpha")
        grid.DataView.AddRow(2, "Beta")
        grid.SelectionMode = DRAVOLIODataGridSelectionMode.Row
        grid.SelectedRowIndex = 1

        Dim snapshot = grid.CreateAccessibilitySnapshot()
        If snapshot Is Nothing Then
            Return False
        End If

        If snapshot.Rows Is Nothing OrElse
           snapshot.Rows.Count <> 2 Then
            Return False
        End If

        If Not snapshot.HasSelection Then
            Return False
        End If

        ' In row mode the snapshot must report a selection but no selected cell, while focus still
        ' lands on a cell.
        If snapshot.SelectedCell IsNot Nothing Then
            Return False
        End If

        If snapshot.FocusedCell Is Nothing Then
            Return False
        End If

        If snapshot.FocusedCell.RowIndex <> 1 Then
            Return False
        End If

        ' The focused cell sits in the selected row at the first display column, index 0.
        If snapshot.FocusedCell.DisplayColumnIndex <> 0 Then
            Return False
        End If

        If Not snapshot.Rows(1).IsSelected Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(snapshot.Rows(1).Name) Then
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
