Namespace TextInput
    ''' <summary>
    ''' Deletes the selection or the character (with ctrl, up to the next word) after the caret.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextDeleteForwardCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Fixed at construction, so one instance always deletes the same way; it goes straight to
        ''' the editor as its ctrl flag, which picks word deletion over single-character deletion.
        ''' </summary>
        Private ReadOnly _ctrl As Boolean

        Friend Sub New(ctrl As Boolean)
            _ctrl = ctrl
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return DRAVOLIOTextEditKind.Delete
            End Get
        End Property

        Friend ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The navigator is unused. The result is True only when the text really changed, so it is
        ''' False for a read-only state or a caret already at the end with nothing selected.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return editor.DeleteForward(state, _ctrl)
        End Function
    End Class
End Namespace
