Namespace TextInput
    ''' <summary>
    ''' Selects the word at an index.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextSelectWordCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' Text index whose word is selected, captured at construction. It is not range-checked
        ''' here, so the navigator alone decides what an out-of-range index does.
        ''' </summary>
        Private ReadOnly _index As Integer

        Friend Sub New(index As Integer)
            _index = index
        End Sub

        ''' <summary>
        ''' Reported as selection-only with AffectsText False, since selecting a word leaves the
        ''' text unchanged.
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
        ''' Passes the stored index to SelectWordAt; the editor argument is not used.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.SelectWordAt(state, _index)
        End Function
    End Class
End Namespace
