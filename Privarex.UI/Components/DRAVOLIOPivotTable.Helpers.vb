' Reports what the pivot viewport currently shows and lets diagnostics resize a separate viewport,
' working on the same row and column lists and scroll indexes that rendering uses.
' CreateMatrixWindowSnapshot clamps the current top row and left column to the list bounds and
' lists every row/column key pair inside the window. GetRealizedCellKeys and
' HasBoundedMatrixWindow both start from that snapshot. The two setters store diagnostic
' capacities, which ResolveDiagnosticRowCapacity and ResolveDiagnosticColumnCapacity read. The
' setters and EnsureCellVisible then write the shared _topRowIndex and _leftColumnIndex directly,
' so the next render starts from those indexes.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Components
''' <summary>
''' Diagnostic helpers for the production pivot table.
'''
''' These snapshots describe the control without changing WinForms buffer
''' creation and keep comparison and snapshot helpers explicit and focused.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOPivotTable

    ''' <summary>
    ''' Provides a stable diagnostic manifest for pivot behavior without changing
    ''' caller selection or WinForms focus.
    ''' </summary>
    Friend Function CreatePivotTableReadinessManifest() As DRAVOLIOPivotTableReadinessManifest
        ' Delegates entirely to the manifest's default factory; no table state is passed in.
        Return DRAVOLIOPivotTableReadinessManifest.CreateDefault()
    End Function

    ''' <summary>
    ''' Provides a stable revision marker for pivot-source projection state.
    ''' </summary>
    Friend ReadOnly Property PivotProjectionRevision As Integer
        Get
            ' Reads the same field as PivotSourceRevision: -1 until a source projection stores a
            ' revision, and reset to -1 when the source is cleared or detached by a manual edit.
            Return _pivotSourceRevision
        End Get
    End Property
    ''' <summary>
    ''' Captures the realized matrix window without changing caller selection or focus.
    ''' </summary>
    Friend Function CreateMatrixWindowSnapshot(Optional requestedRowCapacity As Integer = 0, Optional requestedColumnCapacity As Integer = 0) As DRAVOLIOPivotMatrixWindowSnapshot
        ' A request of zero or less falls back to the stored diagnostic capacity; either way the
        ' value is clamped to between 1 and the row (or column) count, and stays 1 for an empty
        ' table.
        Dim rowCapacity = ResolveDiagnosticRowCapacity(requestedRowCapacity)
        Dim columnCapacity = ResolveDiagnosticColumnCapacity(requestedColumnCapacity)

        ' An empty table yields the inverted ranges 0..-1, so no cells are listed, while the
        ' counts, capacities and revision are still reported.
        If _rows.Count <= 0 OrElse _columns.Count <= 0 Then
            Return New DRAVOLIOPivotMatrixWindowSnapshot(0, -1, 0, -1, _rows.Count, _columns.Count, rowCapacity, columnCapacity, _pivotSourceRevision, Array.Empty(Of DRAVOLIOPivotMatrixCellWindowEntry)())
        End If

        ' The scroll indexes can be stale relative to the lists, so both are clamped first.
        ' Example: 10 rows, _topRowIndex 12, capacity 4 gives top 9 and last row min(9, 12) = 9.
        Dim normalizedTopRowIndex = Math.Max(0, Math.Min(_topRowIndex, _rows.Count - 1))
        Dim lastVisibleRowIndex = Math.Min(_rows.Count - 1, normalizedTopRowIndex + rowCapacity - 1)
        Dim normalizedLeftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, _columns.Count - 1))
        Dim rightVisibleColumnIndex = Math.Min(_columns.Count - 1, normalizedLeftColumnIndex + columnCapacity - 1)
        Dim visibleEntries As New List(Of DRAVOLIOPivotMatrixCellWindowEntry)()

        For rowIndex = normalizedTopRowIndex To lastVisibleRowIndex
            Dim row = _rows(rowIndex)
            ' Null entries are skipped rather than failing the snapshot.
            If row Is Nothing Then Continue For

            For columnIndex = normalizedLeftColumnIndex To rightVisibleColumnIndex
                Dim column = _columns(columnIndex)
                If column Is Nothing Then Continue For

                ' Entries are added row-major, so consumers see the window top to bottom and,
                ' within a row, in ascending column index.
                visibleEntries.Add(New DRAVOLIOPivotMatrixCellWindowEntry(row.Key, column.Key))
            Next
        Next

        Return New DRAVOLIOPivotMatrixWindowSnapshot(
            normalizedTopRowIndex,
            lastVisibleRowIndex,
            normalizedLeftColumnIndex,
            rightVisibleColumnIndex,
            _rows.Count,
            _columns.Count,
            rowCapacity,
            columnCapacity,
            _pivotSourceRevision,
            visibleEntries)
    End Function

    ''' <summary>
    ''' Lists realized pivot cell keys for diagnostics and non-invasive viewport assertions.
    ''' </summary>
    Friend Function GetRealizedCellKeys(Optional requestedRowCapacity As Integer = 0, Optional requestedColumnCapacity As Integer = 0) As IReadOnlyList(Of String)
        Dim windowSnapshot = CreateMatrixWindowSnapshot(requestedRowCapacity, requestedColumnCapacity)
        Dim keys As New List(Of String)()
        For Each entry In windowSnapshot.RealizedCells
            If entry Is Nothing Then Continue For
            ' Joined with BuildCellKey, so each string has the same form as the keys of _values
            ' and _pivotDrilldown.
            keys.Add(BuildCellKey(entry.RowKey, entry.ColumnKey))
        Next

        ' The array copy detaches the result from the working list.
        Return New ReadOnlyCollection(Of String)(keys.ToArray())
    End Function

    ''' <summary>
    ''' Verifies that large matrices produce a bounded realized window.
    ''' </summary>
    Friend Function HasBoundedMatrixWindow(totalCellThreshold As Integer, maxRealizedRows As Integer, maxRealizedColumns As Integer) As Boolean
        ' The snapshot uses the same limits that are checked below, so the realized counts are
        ' already clamped; the checks mainly confirm that the matrix is large enough and only
        ' partly realized.
        Dim windowSnapshot = CreateMatrixWindowSnapshot(maxRealizedRows, maxRealizedColumns)
        Dim rowCapacity = Math.Max(1, maxRealizedRows)
        Dim columnCapacity = Math.Max(1, maxRealizedColumns)

        ' All five conditions must hold; a threshold of zero or less counts as 1, and CLng widens
        ' the capacity product so large limits cannot overflow Integer.
        Return windowSnapshot.TotalCellCount >= Math.Max(1, totalCellThreshold) AndAlso
               windowSnapshot.RealizedRowCount <= rowCapacity AndAlso
               windowSnapshot.RealizedColumnCount <= columnCapacity AndAlso
               windowSnapshot.RealizedCellCount <= CLng(rowCapacity) * columnCapacity AndAlso
               windowSnapshot.CoversPartialMatrix
    End Function

    ''' <summary>
    ''' Exercises the actual row scroll boundary used by pointer wheel routing.
    ''' </summary>
    Friend Function SetDiagnosticRowViewportCapacity(capacity As Integer) As Boolean
        ' Clamps to 1..1000, the same bound as the row cap used in source projection. Example: 0
        ' becomes 1, 5000 becomes 1000.
        Dim safeCapacity = Math.Max(1, Math.Min(Math.Max(1, capacity), 1000))
        ' An unchanged capacity means no redraw, but the call still reports success.
        If _diagnosticRowViewportCapacity = safeCapacity Then Return True

        _diagnosticRowViewportCapacity = safeCapacity
        ' Pulls the top row back so a full window fits under the new capacity. Example: 20 rows,
        ' capacity 8, top 15 becomes 12.
        _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTopForCapacity(safeCapacity)))
        InvalidateVisual()
        Return True
    End Function

    ''' <summary>
    ''' Exercises the production horizontal viewport without changing WinForms focus.
    ''' </summary>
    Friend Function SetDiagnosticColumnViewportCapacity(capacity As Integer) As Boolean
        ' Clamps to 1..100, the same bound as the column cap used in source projection.
        Dim safeCapacity = Math.Max(1, Math.Min(Math.Max(1, capacity), 100))
        If _diagnosticColumnViewportCapacity = safeCapacity Then Return True

        _diagnosticColumnViewportCapacity = safeCapacity
        ' Same clamping as for rows. Example: 30 columns, capacity 10, left 25 becomes 20.
        _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, ResolveColumnViewportMaxLeftForCapacity(safeCapacity)))
        InvalidateVisual()
        Return True
    End Function

    ''' <summary>
    ''' Scrolls the selected cell into the production viewport and raises the same
    ''' semantic change as selection-to-view synchronization.
    ''' </summary>
    Friend Function EnsureCellVisible(rowKey As String, columnKey As String) As Boolean
        ' FindRow and FindColumn trim the keys; blank or unknown keys return False without
        ' touching the selection or the scroll position.
        Dim row = FindRow(rowKey)
        Dim column = FindColumn(columnKey)
        If row Is Nothing OrElse column Is Nothing Then Return False

        Dim rowIndex As Integer = -1
        Dim columnIndex As Integer = -1
        If Not _rowIndexByKey.TryGetValue(row.Key, rowIndex) Then Return False
        If Not _columnIndexByKey.TryGetValue(column.Key, columnIndex) Then Return False

        ' Computed before assignment so the event below fires only for a real change, while
        ' scrolling happens either way.
        Dim selectionChanged = Not String.Equals(_selectedRowKey, row.Key, StringComparison.Ordinal) OrElse
                               Not String.Equals(_selectedColumnKey, column.Key, StringComparison.Ordinal)
        _selectedRowKey = row.Key
        _selectedColumnKey = column.Key

        ' Scrolling here uses the diagnostic capacity rather than the render-time
        ' _rowViewportCapacity.
        Dim rowCapacity = ResolveDiagnosticRowCapacity(0)
        Dim rowMaxTop = ResolveRowViewportMaxTopForCapacity(rowCapacity)
        ' Three cases. If the row is above the window, it becomes the top row. If it is below, it
        ' becomes the last visible row. If it is already inside, the top is only clamped. Example:
        ' capacity 5, top 0, row 12 gives top 12 - 5 + 1 = 8, limited by rowMaxTop.
        If rowIndex < _topRowIndex Then
            _topRowIndex = Math.Max(0, rowIndex)
        ElseIf rowIndex >= _topRowIndex + rowCapacity Then
            _topRowIndex = Math.Max(0, Math.Min(rowMaxTop, rowIndex - rowCapacity + 1))
        Else
            _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, rowMaxTop))
        End If

        Dim columnCapacity = ResolveDiagnosticColumnCapacity(0)
        Dim columnMaxLeft = ResolveColumnViewportMaxLeftForCapacity(columnCapacity)
        ' The same three cases as for rows, applied to the left column.
        If columnIndex < _leftColumnIndex Then
            _leftColumnIndex = Math.Max(0, columnIndex)
        ElseIf columnIndex >= _leftColumnIndex + columnCapacity Then
            _leftColumnIndex = Math.Max(0, Math.Min(columnMaxLeft, columnIndex - columnCapacity + 1))
        Else
            _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, columnMaxLeft))
        End If

        InvalidateVisual()
        ' Unlike SetSelection, no selection motion is started, so the highlight jumps without
        ' animation.
        If selectionChanged Then
            RaiseSelectedCellChangedSafe()
        End If
        Return True
    End Function
    ''' <summary>
    ''' A positive request overrides the stored diagnostic capacity; the result is never below 1 or
    ''' above the row count, except that an empty table reports 1.
    ''' </summary>
    Private Function ResolveDiagnosticRowCapacity(requestedCapacity As Integer) As Integer
        If requestedCapacity > 0 Then
            Return Math.Max(1, Math.Min(requestedCapacity, Math.Max(1, _rows.Count)))
        End If

        Return Math.Max(1, Math.Min(_diagnosticRowViewportCapacity, Math.Max(1, _rows.Count)))
    End Function
    Private Function ResolveDiagnosticColumnCapacity(requestedCapacity As Integer) As Integer
        If requestedCapacity > 0 Then
            Return Math.Max(1, Math.Min(requestedCapacity, Math.Max(1, _columns.Count)))
        End If

        Return Math.Max(1, Math.Min(_diagnosticColumnViewportCapacity, Math.Max(1, _columns.Count)))
    End Function

    ''' <summary>
    ''' Largest top index that still fills a window, or 0 when all rows fit. Example: 20 rows,
    ''' capacity 8 gives 12.
    ''' </summary>
    Private Function ResolveRowViewportMaxTopForCapacity(capacity As Integer) As Integer
        Return Math.Max(0, _rows.Count - Math.Max(1, capacity))
    End Function

    Private Function ResolveColumnViewportMaxLeftForCapacity(capacity As Integer) As Integer
        Return Math.Max(0, _columns.Count - Math.Max(1, capacity))
    End Function
End Class
End Namespace
