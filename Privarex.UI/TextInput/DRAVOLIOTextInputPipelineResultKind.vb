' Kind of effect a text input pipeline step reports; None, value zero, is the unassigned default.
Namespace TextInput
    Friend Enum DRAVOLIOTextInputPipelineResultKind
        None
        Consumed
        CaretChanged
        TextChanged
        VisualChanged
    End Enum
End Namespace
