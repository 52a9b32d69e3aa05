Namespace TextInput
    ''' <summary>
    ''' Moves the caret to the start of the next word.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMoveNextWordCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' When True the move extends the selection; otherwise how the selection is handled is up
        ''' to the navigator.
        ''' </summary>
        Private ReadOnly _extendSelection As Boolean

        Friend Sub New(extendSelection As Boolean)
            _extendSelection = extendSelection
        End Sub

        ''' <summary>
        ''' A selection-only kind; the text is left untouched.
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
        ''' Where a word starts is decided by the navigator; this command just passes the flag on.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.MoveToNextWord(state, _extendSelection)
        End Function
    End Class
End Namespace
