Namespace Components
''' <summary>
''' Carries old and new committed values for one cell mutation.
''' </summary>
Public NotInheritable Class DRAVOLIODataGridCellValueChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Gets the changed cell address.
    ''' </summary>
    Public ReadOnly Property Address As DRAVOLIODataGridCellAddress

    ''' <summary>
    ''' Gets the previous committed value.
    ''' </summary>
    Public ReadOnly Property OldValue As Object

    ''' <summary>
    ''' Gets the newly committed value.
    ''' </summary>
    Public ReadOnly Property NewValue As Object

    ''' <summary>
    ''' Initializes one cell value change event.
    ''' </summary>
    Friend Sub New(address As DRAVOLIODataGridCellAddress, oldValue As Object, newValue As Object)
        ' A null address becomes (-1, -1), so Address is never null and handlers can test
        ' Address.IsValid instead.
        Me.Address = If(address, New DRAVOLIODataGridCellAddress(-1, -1))
        Me.OldValue = oldValue
        Me.NewValue = newValue
    End Sub
End Class
End Namespace
