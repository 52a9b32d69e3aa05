' Describes one group in the grouped visible order: the group column key, the shared value text,
' the inclusive span of visible positions the group occupies, and its row count. Constructor
' inputs are normalized so blank text reads "(Blank)", indexes are non-negative and the last index
' is never before the first.
Namespace Components
Friend NotInheritable Class DRAVOLIODataViewGroupBucket

    Friend ReadOnly Property ColumnKey As String
    Friend ReadOnly Property ValueText As String
    Friend ReadOnly Property FirstVisibleRowIndex As Integer
    Friend ReadOnly Property LastVisibleRowIndex As Integer
    Friend ReadOnly Property RowCount As Integer

    Friend Sub New(columnKey As String,
                   valueText As String,
                   firstVisibleRowIndex As Integer,
                   lastVisibleRowIndex As Integer,
                   rowCount As Integer)
        Me.ColumnKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        Me.ValueText = NormalizeValueText(valueText)
        Me.FirstVisibleRowIndex = Math.Max(0, firstVisibleRowIndex)
        Me.LastVisibleRowIndex = Math.Max(Me.FirstVisibleRowIndex, lastVisibleRowIndex)
        Me.RowCount = Math.Max(0, rowCount)
    End Sub

    Friend ReadOnly Property HeaderText As String
        Get
            ' Two spaces separate the value from the count, as in North  (12). The count is
            ' formatted with the culture that is current at each read.
            Return Me.ValueText & "  (" & Me.RowCount.ToString(DRAVOLIODataViewCultureSnapshot.CaptureCurrent().FormatCulture) & ")"
        End Get
    End Property

    Private Shared Function NormalizeValueText(value As String) As String
        Dim resolved As String = (If(value, String.Empty)).Trim()
        If resolved.Length = 0 Then Return "(Blank)"
        Return resolved
    End Function

End Class
End Namespace
