Namespace TextInput
    ''' <summary>
    ''' One IME composition step: begin, update, commit or cancel, with the composition text and the
    ''' IME's selection inside it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionCommand
        Friend Sub New(action As DRAVOLIOTextCompositionAction,
                       Optional text As String = "",
                       Optional selectionStart As Integer = 0,
                       Optional selectionLength As Integer = 0)
            Me.Action = action
            Me.Text = If(text, String.Empty)
            Me.SelectionStart = Math.Max(0, selectionStart)
            Me.SelectionLength = Math.Max(0, selectionLength)
        End Sub

        Friend ReadOnly Property Action As DRAVOLIOTextCompositionAction
        Friend ReadOnly Property Text As String
        Friend ReadOnly Property SelectionStart As Integer
        Friend ReadOnly Property SelectionLength As Integer
    End Class
End Namespace
