' Captures one viewport window over a pivot matrix: the index ranges shown, the full matrix size,
' the requested capacity, a revision number and the keyed cells present in the window. The
' constructor clamps the numbers and filters the cells once, and every other member derives counts
' or flags from those stored values, so the snapshot does not change after construction.
' ContainsCell answers membership by key pair against the stored cells.
Option Strict On
Option Explicit On

Namespace Components

    ''' <summary>
    ''' Bounds the matrix cells for a viewport window without converting the pivot into dense value storage.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotMatrixWindowSnapshot

        ''' <summary>
        ''' Holds only cells that passed the constructor's null and IsValid filter, copied into a
        ''' fresh array so later changes to the caller's sequence do not reach the snapshot.
        ''' </summary>
        Private ReadOnly _cells As IReadOnlyList(Of DRAVOLIOPivotMatrixCellWindowEntry)

        Friend Sub New(ByVal firstRowIndex As Integer,
                       ByVal lastRowIndex As Integer,
                       ByVal firstColumnIndex As Integer,
                       ByVal lastColumnIndex As Integer,
                       ByVal totalRows As Integer,
                       ByVal totalColumns As Integer,
                       ByVal requestedRowCapacity As Integer,
                       ByVal requestedColumnCapacity As Integer,
                       ByVal projectionRevision As Integer,
                       ByVal cells As IEnumerable(Of DRAVOLIOPivotMatrixCellWindowEntry))

            ' Start indexes and totals are floored at 0 and capacities at 1, while last indexes
            ' are stored as given; a last index below the first reads as an empty range in the
            ' count properties.
            Me.FirstRowIndex = Math.Max(0, firstRowIndex)
            Me.LastRowIndex = lastRowIndex
            Me.FirstColumnIndex = Math.Max(0, firstColumnIndex)
            Me.LastColumnIndex = lastColumnIndex
            Me.TotalRows = Math.Max(0, totalRows)
            Me.TotalColumns = Math.Max(0, totalColumns)
            Me.RequestedRowCapacity = Math.Max(1, requestedRowCapacity)
            Me.RequestedColumnCapacity = Math.Max(1, requestedColumnCapacity)
            Me.ProjectionRevision = projectionRevision

            Dim realized As New List(Of DRAVOLIOPivotMatrixCellWindowEntry)
            If cells IsNot Nothing Then
                For Each cell As DRAVOLIOPivotMatrixCellWindowEntry In cells
                    ' Duplicate key pairs are kept as separate entries, so RealizedCellCount
                    ' counts each one.
                    If cell IsNot Nothing AndAlso cell.IsValid Then realized.Add(cell)
                Next
            End If

            _cells = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOPivotMatrixCellWindowEntry)(realized.ToArray())
        End Sub

        Friend ReadOnly Property FirstRowIndex As Integer
        Friend ReadOnly Property LastRowIndex As Integer
        Friend ReadOnly Property FirstColumnIndex As Integer
        Friend ReadOnly Property LastColumnIndex As Integer
        Friend ReadOnly Property TotalRows As Integer
        Friend ReadOnly Property TotalColumns As Integer
        Friend ReadOnly Property RequestedRowCapacity As Integer
        Friend ReadOnly Property RequestedColumnCapacity As Integer
        Friend ReadOnly Property ProjectionRevision As Integer

        Friend ReadOnly Property RealizedCells As IReadOnlyList(Of DRAVOLIOPivotMatrixCellWindowEntry)
            Get
                Return _cells
            End Get
        End Property

        ''' <summary>
        ''' Multiplies in Long so large grids do not overflow Integer: 100000 rows by 100000 columns
        ''' gives 10000000000.
        ''' </summary>
        Friend ReadOnly Property TotalCellCount As Long
            Get
                Return CLng(TotalRows) * CLng(TotalColumns)
            End Get
        End Property

        ''' <summary>
        ''' The range is inclusive: first 3 and last 7 yield 5 rows, while last -1 with first 0
        ''' yields 0.
        ''' </summary>
        Friend ReadOnly Property RealizedRowCount As Integer
            Get
                If TotalRows <= 0 OrElse LastRowIndex < FirstRowIndex Then Return 0
                Return LastRowIndex - FirstRowIndex + 1
            End Get
        End Property

        Friend ReadOnly Property RealizedColumnCount As Integer
            Get
                If TotalColumns <= 0 OrElse LastColumnIndex < FirstColumnIndex Then Return 0
                Return LastColumnIndex - FirstColumnIndex + 1
            End Get
        End Property

        Friend ReadOnly Property RealizedCellCount As Integer
            Get
                Return _cells.Count
            End Get
        End Property

        ''' <summary>
        ''' Capped at Integer.MaxValue: capacities of 50000 by 50000 give 2500000000 in Long, which
        ''' is returned as 2147483647.
        ''' </summary>
        Friend ReadOnly Property RequestedCellCapacity As Integer
            Get
                Return CInt(Math.Min(CLng(RequestedRowCapacity) * CLng(RequestedColumnCapacity), CLng(Integer.MaxValue)))
            End Get
        End Property

        ''' <summary>
        ''' True also when the matrix has rows and columns but no valid cells were supplied.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return TotalRows <= 0 OrElse TotalColumns <= 0 OrElse RealizedCellCount <= 0
            End Get
        End Property

        Friend ReadOnly Property IsBounded As Boolean
            Get
                Return RealizedRowCount <= RequestedRowCapacity _
                    AndAlso RealizedColumnCount <= RequestedColumnCapacity _
                    AndAlso RealizedCellCount <= RequestedCellCapacity
            End Get
        End Property

        ''' <summary>
        ''' Example: 100 total rows with a window of rows 0 to 19 gives 20 realized rows, so the
        ''' result is True; it is also True when the window spans every row and column but fewer
        ''' cells were supplied than rows times columns.
        ''' </summary>
        Friend ReadOnly Property CoversPartialMatrix As Boolean
            Get
                Return TotalRows > RealizedRowCount OrElse TotalColumns > RealizedColumnCount OrElse TotalCellCount > RealizedCellCount
            End Get
        End Property

        ''' <summary>
        ''' Trims both arguments as the cell entries trim their keys, then scans the list and
        ''' matches both keys with ordinal case-insensitive comparison, so "North" matches a stored
        ''' "north"; a blank argument returns False at once.
        ''' </summary>
        Friend Function ContainsCell(ByVal rowKey As String, ByVal columnKey As String) As Boolean
            Dim row As String = If(rowKey, String.Empty).Trim()
            Dim column As String = If(columnKey, String.Empty).Trim()
            If row.Length = 0 OrElse column.Length = 0 Then Return False

            For Each cell As DRAVOLIOPivotMatrixCellWindowEntry In _cells
                If cell IsNot Nothing AndAlso
                   String.Equals(cell.RowKey, row, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(cell.ColumnKey, column, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
