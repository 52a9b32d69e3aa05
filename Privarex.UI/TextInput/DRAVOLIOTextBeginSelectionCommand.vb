Namespace TextInput
    ''' <summary>
    ''' Starts a pointer selection gesture at an index.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextBeginSelectionCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' The character index where the gesture starts, passed to the navigator as given.
        ''' </summary>
        Private ReadOnly _index As Integer

        Friend Sub New(index As Integer)
            _index = index
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOTextEditKind Implements IMASTextInputCommand.Kind
            Get
                ' A selection-only kind: if the state's version changes but the text does not, the
                ' runner only breaks the typing merge and records no undo step.
                Return DRAVOLIOTextEditKind.SelectionOnly
            End Get
        End Property

        Friend ReadOnly Property AffectsText As Boolean Implements IMASTextInputCommand.AffectsText
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Uses only the navigator; the editor argument is not touched.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.BeginSelection(state, _index)
        End Function
    End Class
End Namespace
