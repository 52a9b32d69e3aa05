Namespace TextInput
    ''' <summary>
    ''' Inserts text in place of the selection, recorded under the given edit kind (typing merges
    ''' into one undo step).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInsertCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Normalized to empty in the constructor, so Execute never hands Nothing to the editor.
        ''' </summary>
        Private ReadOnly _value As String
        Private ReadOnly _kind As DRAVOLIOTextEditKind

        Friend Sub New(value As String, kind As DRAVOLIOTextEditKind)
            _value = If(value, String.Empty)
            _kind = kind
        End Sub

        ''' <summary>
        ''' The kind comes from the caller, so this one command serves typing and the other
        ''' insertions that are recorded differently.
        ''' </summary>
        Friend ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                Return _kind
            End Get
        End Property

        ''' <summary>
        ''' True whatever the value is; the Boolean returned by Execute is the editor's own result.
        ''' </summary>
        Friend ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return True
            End Get
        End Property

        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            ' All the work is left to the editor; the navigator is not used.
            Return editor.InsertText(state, _value)
        End Function
    End Class
End Namespace
