Namespace TextInput
    ''' <summary>
    ''' Selects the whole text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextSelectAllCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' SelectionOnly with AffectsText False: the command moves only the selection and leaves
        ''' the text as it is.
        ''' </summary>
        Friend ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return DRAVOLIOTextEditKind.SelectionOnly
            End Get
        End Property

        Friend ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only the navigator is used; the editor is ignored, and the result is what SelectAll
        ''' reports.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.SelectAll(state)
        End Function
    End Class
End Namespace
