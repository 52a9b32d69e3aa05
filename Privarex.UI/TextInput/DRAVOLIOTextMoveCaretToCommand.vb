Namespace TextInput
    ''' <summary>
    ''' Moves the caret to an index, optionally extending the selection.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMoveCaretToCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' The target is stored unclamped; bringing it into range is left to the navigator.
        ''' </summary>
        Private ReadOnly _target As Integer
        Private ReadOnly _extendSelection As Boolean

        Friend Sub New(target As Integer, extendSelection As Boolean)
            _target = target
            _extendSelection = extendSelection
        End Sub

        ''' <summary>
        ''' Recorded as a selection-only change, like the other caret moves.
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
        ''' Only the navigator is used; its result is returned unchanged.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.MoveTo(state, _target, _extendSelection)
        End Function
    End Class
End Namespace
