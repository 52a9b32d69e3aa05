Namespace Components

    ''' <summary>
    ''' Immutable content of one summary cell. Text is never Nothing, so HasText needs no null
    ''' check. The key is normalized with DRAVOLIODataGridColumn.NormalizeKey.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummaryCell

        Friend Sub New(
            ByVal columnIndex As Integer,
            ByVal columnKey As String,
            ByVal text As String,
            ByVal isPrimary As Boolean,
            ByVal isNumericSummary As Boolean)

            _ColumnIndex = columnIndex
            _ColumnKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            _Text = If(text, String.Empty)
            _IsPrimary = isPrimary
            _IsNumericSummary = isNumericSummary

        End Sub

        Friend ReadOnly Property ColumnIndex As Integer

        Friend ReadOnly Property ColumnKey As String

        Friend ReadOnly Property Text As String

        Friend ReadOnly Property IsPrimary As Boolean

        Friend ReadOnly Property IsNumericSummary As Boolean

        Friend ReadOnly Property HasText As Boolean
            Get
                Return Me.Text.Length > 0
            End Get
        End Property

    End Class

End Namespace
