Namespace TextInput
    ''' <summary>
    ''' Inserts pasted text in place of the selection.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextPasteCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Text inserted on every Execute, fixed when the command is built.
        ''' </summary>
        Private ReadOnly _value As String

        Friend Sub New(value As String)
            _value = value
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return DRAVOLIOTextEditKind.Paste
            End Get
        End Property

        ''' <summary>
        ''' True because running the command replaces text, unlike the selection-only commands.
        ''' </summary>
        Friend ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Only the editor is used; the navigator is ignored. The result is whatever InsertText
        ''' reports for the stored text.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return editor.InsertText(state, _value)
        End Function
    End Class
End Namespace
