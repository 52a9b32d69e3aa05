Namespace TextInput
    ''' <summary>
    ''' What the input pipeline did with one key, text or composition event: whether it was handled,
    ''' which kind of effect it had and whether anything changed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputPipelineResult
        ''' <summary>
        ''' The event was not for the text box; the host may route it elsewhere.
        ''' </summary>
        Friend Shared ReadOnly Unhandled As New DRAVOLIOTextInputPipelineResult(DRAVOLIOTextInputPipelineResultKind.None, False, False)

        Friend Sub New(kind As DRAVOLIOTextInputPipelineResultKind, handled As Boolean, changed As Boolean)
            Me.Kind = kind
            Me.Handled = handled
            Me.Changed = changed
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOTextInputPipelineResultKind
        Friend ReadOnly Property Handled As Boolean
        Friend ReadOnly Property Changed As Boolean

        Friend Shared Function Consumed() As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(DRAVOLIOTextInputPipelineResultKind.Consumed, True, False)
        End Function

        Friend Shared Function CaretChanged(changed As Boolean) As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(DRAVOLIOTextInputPipelineResultKind.CaretChanged, True, changed)
        End Function

        Friend Shared Function TextChanged(changed As Boolean) As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(DRAVOLIOTextInputPipelineResultKind.TextChanged, True, changed)
        End Function

        Friend Shared Function VisualChanged(changed As Boolean) As DRAVOLIOTextInputPipelineResult
            Return New DRAVOLIOTextInputPipelineResult(DRAVOLIOTextInputPipelineResultKind.VisualChanged, True, changed)
        End Function
    End Class
End Namespace
