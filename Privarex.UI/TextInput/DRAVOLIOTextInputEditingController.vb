Namespace TextInput

    ''' <summary>
    ''' Each instance owns its own pipeline. All calls pass straight through to it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputEditingController
        ''' <summary>
        ''' Created once with the controller and, being ReadOnly, never reassigned, so any state the
        ''' pipeline keeps carries across all calls on this instance.
        ''' </summary>
        Private ReadOnly _pipeline As New DRAVOLIOTextInputPipeline

        ''' <summary>
        ''' Arguments and result pass unchanged; nothing is checked here.
        ''' </summary>
        Friend Function ProcessKey(ctx As DRAVOLIOTextInputContext, keyCode As Keys, modifiers As Keys) As DRAVOLIOTextInputPipelineResult
            Return _pipeline.ProcessKey(ctx, keyCode, modifiers)
        End Function

        ''' <summary>
        ''' Null or empty text is not screened here.
        ''' </summary>
        Friend Function ProcessTextInput(ctx As DRAVOLIOTextInputContext, text As String) As DRAVOLIOTextInputPipelineResult
            Return _pipeline.ProcessTextInput(ctx, text)
        End Function

        ''' <summary>
        ''' Composition commands share one pipeline with key and text input.
        ''' </summary>
        Friend Function ProcessComposition(ctx As DRAVOLIOTextInputContext, command As DRAVOLIOTextCompositionCommand) As DRAVOLIOTextInputPipelineResult
            Return _pipeline.ProcessComposition(ctx, command)
        End Function
    End Class
End Namespace
