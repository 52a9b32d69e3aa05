' Builds an immutable, read-only description of a data grid's accessibility state. A grid-level
' snapshot holds column header entries and row entries, and each row holds its cell entries. The
' snapshot also keeps the selected cell, the focused cell, and flags for keyboard focus and
' right-to-left layout. Each constructor normalizes its input once: null strings become empty,
' grid counts are clamped at zero, and incoming sequences are copied into read-only lists with
' null items dropped. Nothing is checked across objects, so whoever builds a snapshot must keep
' its counts, indexes and selection flags consistent.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Components

''' <summary>
''' Non-UIA internal semantic snapshot for DRAVOLIODataGrid runtime states.
''' This model prepares future accessibility work without claiming assistive technology parity.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridAccessibilitySnapshot
    ''' <summary>
    ''' Both lists are filled once in the constructor from copies of the caller's sequences, so
    ''' later changes to those sequences do not reach the snapshot, and neither list is ever
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _columns As IReadOnlyList(Of DRAVOLIODataGridAccessibilityColumnSemantics)
    Private ReadOnly _rows As IReadOnlyList(Of DRAVOLIODataGridAccessibilityRowSemantics)

    Friend Sub New(
        name As String,
        rowCount As Integer,
        columnCount As Integer,
        columns As IEnumerable(Of DRAVOLIODataGridAccessibilityColumnSemantics),
        rows As IEnumerable(Of DRAVOLIODataGridAccessibilityRowSemantics),
        selectedCell As DRAVOLIODataGridAccessibilityCellSemantics,
        focusedCell As DRAVOLIODataGridAccessibilityCellSemantics,
        hasKeyboardFocus As Boolean,
        isRightToLeft As Boolean)

        Me.Name = If(name, String.Empty)
        ' A negative count becomes 0. The counts are stored separately from Columns and Rows, so a
        ' RowCount of 500 can sit beside a Rows list of 20 entries.
        Me.RowCount = Math.Max(0, rowCount)
        Me.ColumnCount = Math.Max(0, columnCount)
        _columns = MaterializeColumns(columns)
        _rows = MaterializeRows(rows)
        ' SelectedCell and FocusedCell are kept as given and may be Nothing. They are not checked
        ' against the IsSelected or IsFocused flags of the cells inside Rows.
        Me.SelectedCell = selectedCell
        Me.FocusedCell = focusedCell
        Me.HasKeyboardFocus = hasKeyboardFocus
        Me.IsRightToLeft = isRightToLeft
    End Sub

    ''' <summary>
    ''' Role is fixed for each class by its initializer: Grid here, and ColumnHeader, Row and Cell
    ''' for the other semantics types.
    ''' </summary>
    Friend ReadOnly Property Role As DRAVOLIODataGridAccessibilityRole = DRAVOLIODataGridAccessibilityRole.Grid
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property RowCount As Integer
    Friend ReadOnly Property ColumnCount As Integer
    Friend ReadOnly Property SelectedCell As DRAVOLIODataGridAccessibilityCellSemantics
    Friend ReadOnly Property FocusedCell As DRAVOLIODataGridAccessibilityCellSemantics
    Friend ReadOnly Property HasKeyboardFocus As Boolean
    Friend ReadOnly Property IsRightToLeft As Boolean

    ''' <summary>
    ''' True when a selected cell was supplied or any row is flagged selected. With SelectedCell
    ''' Nothing and three rows where only the last has IsSelected True, the row scan still makes
    ''' this True. The scan runs on every read.
    ''' </summary>
    Friend ReadOnly Property HasSelection As Boolean
        Get
            Return SelectedCell IsNot Nothing OrElse HasSelectedRow()
        End Get
    End Property

    Friend ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIODataGridAccessibilityColumnSemantics)
        Get
            Return _columns
        End Get
    End Property

    Friend ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODataGridAccessibilityRowSemantics)
        Get
            Return _rows
        End Get
    End Property

    ''' <summary>
    ''' A linear scan that returns True at the first row flagged IsSelected, and False for an empty
    ''' list.
    ''' </summary>
    Private Function HasSelectedRow() As Boolean
        If _rows Is Nothing Then
            Return False
        End If

        For Each row In _rows
            If row IsNot Nothing AndAlso row.IsSelected Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Copies the sequence into a new list in the same order, dropping null items. A Nothing
    ''' sequence yields an empty read-only list rather than Nothing, so Columns can be enumerated
    ''' without a null check. MaterializeRows and MaterializeCells follow the same rule.
    ''' </summary>
    Private Shared Function MaterializeColumns(columns As IEnumerable(Of DRAVOLIODataGridAccessibilityColumnSemantics)) As IReadOnlyList(Of DRAVOLIODataGridAccessibilityColumnSemantics)
        Dim values As New List(Of DRAVOLIODataGridAccessibilityColumnSemantics)

        If columns IsNot Nothing Then
            For Each column In columns
                If column IsNot Nothing Then
                    values.Add(column)
                End If
            Next
        End If

        Return values.AsReadOnly()
    End Function

    Private Shared Function MaterializeRows(rows As IEnumerable(Of DRAVOLIODataGridAccessibilityRowSemantics)) As IReadOnlyList(Of DRAVOLIODataGridAccessibilityRowSemantics)
        Dim values As New List(Of DRAVOLIODataGridAccessibilityRowSemantics)

        If rows IsNot Nothing Then
            For Each row In rows
                If row IsNot Nothing Then
                    values.Add(row)
                End If
            Next
        End If

        Return values.AsReadOnly()
    End Function
End Class

''' <summary>
''' Describes one column header. ColumnIndex and DisplayColumnIndex are stored as given, with no
''' range check and no relation enforced between them, and null text arguments become empty strings.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridAccessibilityColumnSemantics
    Friend Sub New(
        columnIndex As Integer,
        displayColumnIndex As Integer,
        columnKey As String,
        headerText As String,
        name As String,
        sortState As DRAVOLIODataGridAccessibilitySortState)

        Me.ColumnIndex = columnIndex
        Me.DisplayColumnIndex = displayColumnIndex
        Me.ColumnKey = If(columnKey, String.Empty)
        Me.HeaderText = If(headerText, String.Empty)
        Me.Name = If(name, String.Empty)
        Me.SortState = sortState
    End Sub

    Friend ReadOnly Property Role As DRAVOLIODataGridAccessibilityRole = DRAVOLIODataGridAccessibilityRole.ColumnHeader
    Friend ReadOnly Property ColumnIndex As Integer
    Friend ReadOnly Property DisplayColumnIndex As Integer
    Friend ReadOnly Property ColumnKey As String
    Friend ReadOnly Property HeaderText As String
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property SortState As DRAVOLIODataGridAccessibilitySortState
End Class

''' <summary>
''' Describes one row and its cells. RowIndex is not validated, and IsSelected is the flag the
''' snapshot's HasSelection scans for.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridAccessibilityRowSemantics
    Private ReadOnly _cells As IReadOnlyList(Of DRAVOLIODataGridAccessibilityCellSemantics)

    Friend Sub New(
        rowIndex As Integer,
        name As String,
        sourceRow As DRAVOLIODataGridRow,
        isSelected As Boolean,
        cells As IEnumerable(Of DRAVOLIODataGridAccessibilityCellSemantics))

        Me.RowIndex = rowIndex
        Me.Name = If(name, String.Empty)
        Me.SourceRow = sourceRow
        Me.IsSelected = isSelected
        ' Cells are copied and filtered the same way as the snapshot's Columns, so Cells is never
        ' Nothing and holds no null entries.
        _cells = MaterializeCells(cells)
    End Sub

    Friend ReadOnly Property Role As DRAVOLIODataGridAccessibilityRole = DRAVOLIODataGridAccessibilityRole.Row
    Friend ReadOnly Property RowIndex As Integer
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property SourceRow As DRAVOLIODataGridRow
    Friend ReadOnly Property IsSelected As Boolean

    Friend ReadOnly Property Cells As IReadOnlyList(Of DRAVOLIODataGridAccessibilityCellSemantics)
        Get
            Return _cells
        End Get
    End Property

    Private Shared Function MaterializeCells(cells As IEnumerable(Of DRAVOLIODataGridAccessibilityCellSemantics)) As IReadOnlyList(Of DRAVOLIODataGridAccessibilityCellSemantics)
        Dim values As New List(Of DRAVOLIODataGridAccessibilityCellSemantics)

        If cells IsNot Nothing Then
            For Each cell In cells
                If cell IsNot Nothing Then
                    values.Add(cell)
                End If
            Next
        End If

        Return values.AsReadOnly()
    End Function
End Class

''' <summary>
''' Describes one cell and repeats its column's key, header text and sort state, so a cell can be
''' read without looking up its column. No reference to a column object is kept, so these copies are
''' not synchronized with column entries by this class.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridAccessibilityCellSemantics
    Friend Sub New(
        rowIndex As Integer,
        columnIndex As Integer,
        displayColumnIndex As Integer,
        columnKey As String,
        columnHeaderText As String,
        text As String,
        name As String,
        isSelected As Boolean,
        isFocused As Boolean,
        sortState As DRAVOLIODataGridAccessibilitySortState)

        Me.RowIndex = rowIndex
        Me.ColumnIndex = columnIndex
        Me.DisplayColumnIndex = displayColumnIndex
        Me.ColumnKey = If(columnKey, String.Empty)
        Me.ColumnHeaderText = If(columnHeaderText, String.Empty)
        Me.Text = If(text, String.Empty)
        Me.Name = If(name, String.Empty)
        Me.IsSelected = isSelected
        Me.IsFocused = isFocused
        Me.SortState = sortState
    End Sub

    Friend ReadOnly Property Role As DRAVOLIODataGridAccessibilityRole = DRAVOLIODataGridAccessibilityRole.Cell
    Friend ReadOnly Property RowIndex As Integer
    Friend ReadOnly Property ColumnIndex As Integer
    Friend ReadOnly Property DisplayColumnIndex As Integer
    Friend ReadOnly Property ColumnKey As String
    Friend ReadOnly Property ColumnHeaderText As String
    Friend ReadOnly Property Text As String
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property IsSelected As Boolean
    Friend ReadOnly Property IsFocused As Boolean
    Friend ReadOnly Property SortState As DRAVOLIODataGridAccessibilitySortState
End Class

End Namespace
