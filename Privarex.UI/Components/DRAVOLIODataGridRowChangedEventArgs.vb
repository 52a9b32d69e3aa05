' Describes a row change: either a value change for one column key, or a change of the
' modified-cell state with no key. ModifiedStateChanged is one shared instance reused for every
' modified-state event.
Namespace Components
Friend NotInheritable Class DRAVOLIODataGridRowChangedEventArgs
    Inherits EventArgs

    Friend Shared ReadOnly ModifiedStateChanged As New DRAVOLIODataGridRowChangedEventArgs(String.Empty, False, True)

    Private Sub New(columnKey As String, affectsValues As Boolean, affectsModifiedState As Boolean)
        Dim normalizedKey = If(columnKey, String.Empty).Trim()

        ' A blank key stays empty here instead of becoming "Column", so an empty ColumnKey means
        ' no specific column.
        Me._ColumnKey = If(normalizedKey.Length = 0, String.Empty, DRAVOLIODataGridColumn.NormalizeKey(normalizedKey))
        Me._AffectsValues = affectsValues
        Me._AffectsModifiedState = affectsModifiedState
    End Sub

    Friend Shared Function ValueChanged(columnKey As String) As DRAVOLIODataGridRowChangedEventArgs
        Return New DRAVOLIODataGridRowChangedEventArgs(columnKey, True, False)
    End Function

    Friend ReadOnly Property ColumnKey As String

    Friend ReadOnly Property AffectsValues As Boolean


    Friend ReadOnly Property AffectsModifiedState As Boolean

End Class
End Namespace
