Namespace TextInput
    ''' <summary>
    ''' Runs text input commands against a state and records text changes into the shared undo
    ''' history. A command that only moves the caret or selection breaks the typing merge.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCommandRunner
        Private ReadOnly _undo As DRAVOLIOTextUndoManager

        Friend Sub New(undo As DRAVOLIOTextUndoManager)
            If undo Is Nothing Then Throw New ArgumentNullException(NameOf(undo))
            _undo = undo
        End Sub

        Friend Function Run(state As DRAVOLIOTextInputState,
                            editor As DRAVOLIOTextInputEditor,
                            navigator As DRAVOLIOTextInputNavigator,
                            command As IMASTextInputCommand) As Boolean
            If state Is Nothing OrElse editor Is Nothing OrElse navigator Is Nothing OrElse command Is Nothing Then Return False

            Dim before As DRAVOLIOTextInputState.Snapshot = state.CaptureSnapshot()
            Dim beforeVersion As Integer = state.Version
            Dim changed As Boolean = command.Execute(state, editor, navigator)

            If Not String.Equals(before.Text, state.Text, StringComparison.Ordinal) Then
                ' Only typing merges, so any other edit closes the open typing step first.
                If command.Kind <> DRAVOLIOTextEditKind.Typing Then _undo.BreakMerge()
                _undo.Record(before, state.CaptureSnapshot(), command.Kind)
            ElseIf beforeVersion <> state.Version Then
                _undo.BreakMerge()
            End If
            Return changed
        End Function
    End Class
End Namespace
