Namespace TextInput
    ''' <summary>
    ''' Turns key presses, typed text and IME composition steps into controller calls. Keys the
    ''' text box does not use come back unhandled. A read-only box still moves, selects and copies,
    ''' but consumes every edit without changing the text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputPipeline

        ''' <summary>
        ''' A key is first mapped to an action by ResolveShortcut and then dispatched. Consumed
        ''' means the key was handled with no change. TextChanged and CaretChanged wrap the Boolean
        ''' that the controller or callback returns. An unusable context or an unmapped key returns
        ''' Unhandled.
        ''' </summary>
        Friend Function ProcessKey(ctx As DRAVOLIOTextInputContext, keyCode As Keys, modifiers As Keys) As DRAVOLIOTextInputPipelineResult
            If Not IsUsable(ctx) Then Return DRAVOLIOTextInputPipelineResult.Unhandled

            ' Modifiers are tested by mask, so an extra modifier does not block a match.
            ' Ctrl+Shift+Left, for example, becomes a word move that extends the selection.
            Dim shift As Boolean = (modifiers And Keys.Shift) = Keys.Shift
            Dim ctrl As Boolean = (modifiers And Keys.Control) = Keys.Control
            Dim controller As DRAVOLIOTextInputController = ctx.Controller

            Select Case ResolveShortcut(keyCode, ctrl, shift)
                Case DRAVOLIOTextShortcutAction.Copy
                    ' Copy runs even in a read-only box. Without a copy callback the key is still
                    ' consumed.
                    If ctx.CopySelection IsNot Nothing Then ctx.CopySelection.Invoke()
                    Return DRAVOLIOTextInputPipelineResult.Consumed()
                Case DRAVOLIOTextShortcutAction.Cut
                    ' In a read-only box, or without a cut callback, the key is consumed and the
                    ' text is left unchanged.
                    If ctx.IsReadOnly OrElse ctx.CutSelection Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(ctx.CutSelection.Invoke())
                Case DRAVOLIOTextShortcutAction.Paste
                    If ctx.IsReadOnly OrElse ctx.PasteClipboard Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(ctx.PasteClipboard.Invoke())
                Case DRAVOLIOTextShortcutAction.Undo
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    ' Undo and Redo call the controller directly rather than going through context
                    ' callbacks.
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(controller.Undo())
                Case DRAVOLIOTextShortcutAction.Redo
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(controller.Redo())
                Case DRAVOLIOTextShortcutAction.SelectAll
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(controller.SelectAll())
                Case DRAVOLIOTextShortcutAction.MovePreviousWord
                    ' The shift flag becomes extendSelection for every caret move.
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(controller.MoveCaretToPreviousWord(shift))
                Case DRAVOLIOTextShortcutAction.MoveNextWord
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(controller.MoveCaretToNextWord(shift))
                Case DRAVOLIOTextShortcutAction.MoveVisualLeft
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(MoveVisual(ctx, -1, shift))
                Case DRAVOLIOTextShortcutAction.MoveVisualRight
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(MoveVisual(ctx, 1, shift))
                Case DRAVOLIOTextShortcutAction.Home
                    ' Home and End go to index 0 and to TextLength of the whole text, not to the
                    ' ends of the current line.
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(controller.MoveCaretTo(0, shift))
                Case DRAVOLIOTextShortcutAction.EndKey
                    Return DRAVOLIOTextInputPipelineResult.CaretChanged(controller.MoveCaretTo(controller.TextLength, shift))
                Case DRAVOLIOTextShortcutAction.Backspace
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    ' The ctrl flag is passed to Backspace and DeleteForward unchanged.
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(controller.Backspace(ctrl))
                Case DRAVOLIOTextShortcutAction.DeleteForward
                    If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(controller.DeleteForward(ctrl))
                Case Else
                    Return DRAVOLIOTextInputPipelineResult.Unhandled
            End Select
        End Function

        ''' <summary>
        ''' Inserts typed text. Control characters are dropped (their keys were handled as keys);
        ''' text made only of them is left unhandled.
        ''' </summary>
        Friend Function ProcessTextInput(ctx As DRAVOLIOTextInputContext, text As String) As DRAVOLIOTextInputPipelineResult
            If Not IsUsable(ctx) OrElse String.IsNullOrEmpty(text) Then Return DRAVOLIOTextInputPipelineResult.Unhandled

            Dim typed As New System.Text.StringBuilder(text.Length)
            ' Every control character is removed, including tab, CR and LF, so "a\tb" inserts
            ' "ab". Newlines therefore never arrive through this path.
            For Each ch As Char In text
                If Not Char.IsControl(ch) Then typed.Append(ch)
            Next
            ' Filtering runs before the read-only check. Control-only text is Unhandled even in a
            ' read-only box, while printable text there is Consumed.
            If typed.Length = 0 Then Return DRAVOLIOTextInputPipelineResult.Unhandled
            If ctx.IsReadOnly Then Return DRAVOLIOTextInputPipelineResult.Consumed()

            ' Normalization may shorten or empty the text, for example when remaining capacity is
            ' 0. Empty text is consumed without calling the controller.
            Dim insertText As String = NormalizeForInsert(ctx, typed.ToString())
            If insertText.Length = 0 Then Return DRAVOLIOTextInputPipelineResult.Consumed()
            Return DRAVOLIOTextInputPipelineResult.TextChanged(ctx.Controller.InsertText(insertText))
        End Function

        Friend Function ProcessComposition(ctx As DRAVOLIOTextInputContext, command As DRAVOLIOTextCompositionCommand) As DRAVOLIOTextInputPipelineResult
            ' A read-only box still reaches its own branch here, because only a missing context, a
            ' disabled box, a missing controller or a Nothing command stop the call first.
            If Not IsUsable(ctx) OrElse command Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Unhandled

            ' A read-only box keeps no composition and commits nothing.
            If ctx.IsReadOnly Then
                ' An action of None stays Unhandled even in a read-only box. Any other action
                ' cancels the composition, and VisualChanged is True only if the cancel callback
                ' exists and reports a change.
                If command.Action = DRAVOLIOTextCompositionAction.None Then Return DRAVOLIOTextInputPipelineResult.Unhandled
                Return DRAVOLIOTextInputPipelineResult.VisualChanged(ctx.CancelComposition IsNot Nothing AndAlso ctx.CancelComposition.Invoke())
            End If

            Select Case command.Action
                Case DRAVOLIOTextCompositionAction.Begin
                    ' Beginning a composition requests focus when the box lacks it, before the
                    ' begin callback runs.
                    If Not ctx.HasKeyboardFocus AndAlso ctx.RequestFocus IsNot Nothing Then ctx.RequestFocus.Invoke()
                    If ctx.BeginComposition Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.VisualChanged(ctx.BeginComposition.Invoke(command.Text, command.SelectionStart, command.SelectionLength))
                Case DRAVOLIOTextCompositionAction.Update
                    If ctx.UpdateComposition Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.VisualChanged(ctx.UpdateComposition.Invoke(command.Text, command.SelectionStart, command.SelectionLength))
                Case DRAVOLIOTextCompositionAction.Commit
                    If ctx.CommitComposition Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    ' Committed text goes through the same capacity and normalization step as
                    ' typed text, but control characters are not filtered out here.
                    Return DRAVOLIOTextInputPipelineResult.TextChanged(ctx.CommitComposition.Invoke(NormalizeForInsert(ctx, command.Text)))
                Case DRAVOLIOTextCompositionAction.Cancel
                    If ctx.CancelComposition Is Nothing Then Return DRAVOLIOTextInputPipelineResult.Consumed()
                    Return DRAVOLIOTextInputPipelineResult.VisualChanged(ctx.CancelComposition.Invoke())
                Case Else
                    Return DRAVOLIOTextInputPipelineResult.Unhandled
            End Select
        End Function

        ''' <summary>
        ''' Case blocks do not fall through. A letter key without Ctrl, such as C, leaves the Select
        ''' and returns None. Ctrl+Insert copies and Shift+Insert pastes, and Ctrl is checked first
        ''' when both are held.
        ''' </summary>
        Friend Shared Function ResolveShortcut(keyCode As Keys, ctrl As Boolean, shift As Boolean) As DRAVOLIOTextShortcutAction
            Select Case keyCode
                Case Keys.C
                    If ctrl Then Return DRAVOLIOTextShortcutAction.Copy
                Case Keys.X
                    If ctrl Then Return DRAVOLIOTextShortcutAction.Cut
                Case Keys.V
                    If ctrl Then Return DRAVOLIOTextShortcutAction.Paste
                Case Keys.Z
                    ' Both Ctrl+Shift+Z and Ctrl+Y resolve to Redo.
                    If ctrl Then Return If(shift, DRAVOLIOTextShortcutAction.Redo, DRAVOLIOTextShortcutAction.Undo)
                Case Keys.Y
                    If ctrl Then Return DRAVOLIOTextShortcutAction.Redo
                Case Keys.A
                    If ctrl Then Return DRAVOLIOTextShortcutAction.SelectAll
                Case Keys.Insert
                    If ctrl Then Return DRAVOLIOTextShortcutAction.Copy
                    If shift Then Return DRAVOLIOTextShortcutAction.Paste
                Case Keys.Left
                    ' Arrow, Home, End and Back ignore shift here, because ProcessKey reads shift
                    ' itself as the extend flag.
                    Return If(ctrl, DRAVOLIOTextShortcutAction.MovePreviousWord, DRAVOLIOTextShortcutAction.MoveVisualLeft)
                Case Keys.Right
                    Return If(ctrl, DRAVOLIOTextShortcutAction.MoveNextWord, DRAVOLIOTextShortcutAction.MoveVisualRight)
                Case Keys.Home
                    Return DRAVOLIOTextShortcutAction.Home
                Case Keys.End
                    Return DRAVOLIOTextShortcutAction.EndKey
                Case Keys.Back
                    Return DRAVOLIOTextShortcutAction.Backspace
                Case Keys.Delete
                    ' Shift+Delete alone resolves to Cut. Ctrl+Shift+Delete and plain Delete
                    ' resolve to DeleteForward.
                    Return If(shift AndAlso Not ctrl, DRAVOLIOTextShortcutAction.Cut, DRAVOLIOTextShortcutAction.DeleteForward)
            End Select
            Return DRAVOLIOTextShortcutAction.None
        End Function

        Private Shared Function IsUsable(ctx As DRAVOLIOTextInputContext) As Boolean
            ' A disabled box, or one without a controller, leaves every input Unhandled, so
            ' read-only checks only apply to usable boxes.
            Return ctx IsNot Nothing AndAlso ctx.IsEnabled AndAlso ctx.Controller IsNot Nothing
        End Function

        ''' <summary>
        ''' Visual moves go through the box, which knows the on-screen order; without that callback
        ''' the caret moves logically.
        ''' </summary>
        Private Shared Function MoveVisual(ctx As DRAVOLIOTextInputContext, direction As Integer, extendSelection As Boolean) As Boolean
            ' A visual-move callback decides the direction on screen. Without one, -1 and 1 become
            ' a one-character logical move.
            If ctx.MoveVisualCaret IsNot Nothing Then Return ctx.MoveVisualCaret.Invoke(direction, extendSelection)
            Return ctx.Controller.MoveCaretHorizontal(direction, extendSelection)
        End Function

        Private Shared Function NormalizeForInsert(ctx As DRAVOLIOTextInputContext, value As String) As String
            ' A missing capacity callback means Integer.MaxValue. The capacity only takes effect
            ' through the normalizer; without one the value passes through unchanged.
            Dim capacity As Integer = If(ctx.GetRemainingCapacity Is Nothing, Integer.MaxValue, ctx.GetRemainingCapacity.Invoke())
            If ctx.NormalizeIncomingText Is Nothing Then Return If(value, String.Empty)
            ' A Nothing result from the normalizer becomes an empty string. Typing then consumes
            ' the input without inserting anything, and a commit receives empty text.
            Return If(ctx.NormalizeIncomingText.Invoke(If(value, String.Empty), capacity), String.Empty)
        End Function
    End Class
End Namespace
