' Carries the index of a clicked list view column and the sort direction reported with it. Both
' values are set once through the in-assembly constructor and are read-only after that.
Namespace Components
Public NotInheritable Class DRAVOLIOListViewColumnClickEventArgs
    Inherits EventArgs

    Private ReadOnly _ColumnIndex As Integer
    Private ReadOnly _Direction As DRAVOLIOListViewSortDirection

    Friend Sub New(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection)
        _ColumnIndex = columnIndex
        _Direction = direction
    End Sub

    Public ReadOnly Property ColumnIndex As Integer
        Get
            Return _ColumnIndex
        End Get
    End Property

    Public ReadOnly Property Direction As DRAVOLIOListViewSortDirection
        Get
            Return _Direction
        End Get
    End Property
End Class
End Namespace
