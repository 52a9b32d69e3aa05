Namespace TextInput
    ''' <summary>
    ''' Moves the caret by a number of characters, optionally extending the selection.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMoveCaretHorizontalCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' The delta is passed on unchanged; its sign, size and any clamping are left to the
        ''' navigator.
        ''' </summary>
        Private ReadOnly _delta As Integer
        Private ReadOnly _extendSelection As Boolean

        Friend Sub New(delta As Integer, extendSelection As Boolean)
            _delta = delta
            _extendSelection = extendSelection
        End Sub

        ''' <summary>
        ''' SelectionOnly together with AffectsText False marks this as a move that changes caret or
        ''' selection only.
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

        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            ' The editor is not used; the navigator's result is returned as is.
            Return navigator.MoveHorizontal(state, _delta, _extendSelection)
        End Function
    End Class
End Namespace
