' Holds a trimmed row key and column key that identify one cell, with Nothing stored as an empty
' string so later comparisons never meet a null key.
Option Strict On
Option Explicit On

Namespace Components

    ''' <summary>
    ''' Represents one virtualized matrix cell in row/column-key space without duplicating aggregate values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotMatrixCellWindowEntry

        Friend Sub New(ByVal rowKey As String, ByVal columnKey As String)
            Me.RowKey = Normalize(rowKey)
            Me.ColumnKey = Normalize(columnKey)
        End Sub

        Friend ReadOnly Property RowKey As String

        Friend ReadOnly Property ColumnKey As String

        ''' <summary>
        ''' A cell is valid only when both keys are non-empty after trimming, so whitespace-only or
        ''' Nothing for either key makes it invalid.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return RowKey.Length > 0 AndAlso ColumnKey.Length > 0
            End Get
        End Property

        Private Shared Function Normalize(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Return value.Trim()
        End Function
    End Class
End Namespace
