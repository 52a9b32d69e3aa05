Namespace TextInput
    ''' <summary>
    ''' Deletes the selected text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextDeleteSelectionCommand
        Implements IMASTextInputCommand

        Friend ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return DRAVOLIOTextEditKind.Delete
            End Get
        End Property

        ''' <summary>
        ''' AffectsText is True even when Execute changes nothing; only Execute's return value tells
        ''' whether an edit happened.
        ''' </summary>
        Friend ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The navigator is unused. The editor returns False when nothing is selected or the state
        ''' is read-only or missing, so the caller sees no change then.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return editor.DeleteSelection(state)
        End Function
    End Class
End Namespace
