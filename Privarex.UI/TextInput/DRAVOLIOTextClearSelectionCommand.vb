Namespace TextInput
    ''' <summary>
    ''' Clears the selection and keeps the caret.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextClearSelectionCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' A version change alone only breaks the typing merge; an undo step is recorded only if
        ''' the text itself changed.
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
        ''' Holds no state, so every instance behaves the same. The navigator's result is returned
        ''' as is, and the runner passes it on to its caller.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.ClearSelection(state)
        End Function
    End Class
End Namespace
