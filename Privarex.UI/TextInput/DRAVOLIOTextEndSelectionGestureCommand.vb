Namespace TextInput
    ''' <summary>
    ''' Ends a pointer selection gesture, keeping what it selected.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextEndSelectionGestureCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Selection-only kind together with AffectsText False marks this command as changing no
        ''' text. Only the navigator is consulted.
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
        ''' The editor is unused; the result is whatever the navigator's EndSelectionGesture reports
        ''' for this state.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.EndSelectionGesture(state)
        End Function
    End Class
End Namespace
