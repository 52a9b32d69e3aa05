Namespace TextInput
    ''' <summary>
    ''' Selects a range given by start and length.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextSetSelectionCommand
        Implements IMASTextInputCommand

        ''' <summary>
        ''' The range is given as a start and a length, not a start and an end. Neither value is
        ''' checked here, so a negative or overlong length reaches the navigator unchanged.
        ''' </summary>
        Private ReadOnly _start As Integer
        Private ReadOnly _length As Integer

        Friend Sub New(start As Integer, length As Integer)
            _start = start
            _length = length
        End Sub

        ''' <summary>
        ''' Selection-only with AffectsText False, like the other caret and selection commands.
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
        ''' Passes start and length straight to SetSelection and returns its result; the editor is
        ''' not used.
        ''' </summary>
        Friend Function Execute(state As DRAVOLIOTextInputState, editor As DRAVOLIOTextInputEditor, navigator As DRAVOLIOTextInputNavigator) As Boolean Implements IMASTextInputCommand.Execute
            Return navigator.SetSelection(state, _start, _length)
        End Function
    End Class
End Namespace
