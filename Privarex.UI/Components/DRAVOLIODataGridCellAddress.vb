Namespace Components
''' <summary>
''' Immutable absolute row/column address used by package cell services.
''' </summary>
Public NotInheritable Class DRAVOLIODataGridCellAddress

    ''' <summary>
    ''' Gets zero-based row index.
    ''' </summary>
    Public ReadOnly Property RowIndex As Integer

    ''' <summary>
    ''' Gets zero-based column index.
    ''' </summary>
    Public ReadOnly Property ColumnIndex As Integer

    ''' <summary>
    ''' Initializes one cell address.
    ''' </summary>
    Public Sub New(rowIndex As Integer, columnIndex As Integer)
        ' Indexes are stored as given with no range check, so negative values are allowed; callers
        ' check IsValid.
        Me.RowIndex = rowIndex
        Me.ColumnIndex = columnIndex
    End Sub

    ''' <summary>
    ''' Gets whether the address points to one valid absolute cell.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            ' Only rejects negative indexes. The address is never compared against a grid's row or
            ' column count.
            Return Me.RowIndex >= 0 AndAlso Me.ColumnIndex >= 0
        End Get
    End Property
End Class
End Namespace
