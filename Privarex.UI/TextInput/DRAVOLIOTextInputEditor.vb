Namespace TextInput
    ''' <summary>
    ''' Text edits on a text input state. A read-only state is never edited. Inserted text is cut to
    ''' the remaining MaxLength capacity. Each method returns True when the text changed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputEditor

        ''' <summary>
        ''' Replaces the selection (or inserts at the caret) with value, cut to the remaining
        ''' capacity without splitting a surrogate pair.
        ''' </summary>
        Friend Function InsertText(state As DRAVOLIOTextInputState, value As String) As Boolean
            If state Is Nothing OrElse state.ReadOnly Then Return False
            Dim inserted As String = If(value, String.Empty)
            Dim capacity As Integer = state.GetRemainingCapacity()
            If inserted.Length > capacity Then
                Dim cut As Integer = capacity
                If cut > 0 AndAlso Char.IsHighSurrogate(inserted(cut - 1)) Then cut -= 1
                inserted = inserted.Substring(0, cut)
            End If
            If inserted.Length = 0 AndAlso Not state.HasSelection Then Return False

            Return Replace(state, ResolveEditStart(state), ResolveEditLength(state), inserted)
        End Function

        Friend Function DeleteSelection(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing OrElse state.ReadOnly OrElse Not state.HasSelection Then Return False
            Return Replace(state, state.SelectionStart, state.SelectionLength, String.Empty)
        End Function

        ''' <summary>
        ''' Deletes the selection, else the character (with ctrl, the word) before the caret.
        ''' </summary>
        Friend Function Backspace(state As DRAVOLIOTextInputState, ctrl As Boolean) As Boolean
            If state Is Nothing OrElse state.ReadOnly Then Return False
            If state.HasSelection Then Return DeleteSelection(state)
            Dim caret As Integer = state.CaretIndex
            If caret = 0 Then Return False
            Dim start As Integer = If(ctrl,
                                      DRAVOLIOTextInputNavigator.FindPreviousWordStart(state.Text, caret),
                                      DRAVOLIOTextInputNavigator.PreviousCharacter(state.Text, caret))
            Return Replace(state, start, caret - start, String.Empty)
        End Function

        ''' <summary>
        ''' Deletes the selection, else the character (with ctrl, up to the next word) after the
        ''' caret.
        ''' </summary>
        Friend Function DeleteForward(state As DRAVOLIOTextInputState, ctrl As Boolean) As Boolean
            If state Is Nothing OrElse state.ReadOnly Then Return False
            If state.HasSelection Then Return DeleteSelection(state)
            Dim caret As Integer = state.CaretIndex
            If caret >= state.Text.Length Then Return False
            Dim finish As Integer = If(ctrl,
                                       DRAVOLIOTextInputNavigator.FindNextWordStart(state.Text, caret),
                                       DRAVOLIOTextInputNavigator.NextCharacter(state.Text, caret))
            Return Replace(state, caret, finish - caret, String.Empty)
        End Function

        Private Shared Function ResolveEditStart(state As DRAVOLIOTextInputState) As Integer
            Return If(state.HasSelection, state.SelectionStart, state.CaretIndex)
        End Function

        Private Shared Function ResolveEditLength(state As DRAVOLIOTextInputState) As Integer
            Return If(state.HasSelection, state.SelectionLength, 0)
        End Function

        Private Shared Function Replace(state As DRAVOLIOTextInputState, start As Integer, length As Integer, value As String) As Boolean
            Dim beforeText As String = state.Text
            state.ReplaceRange(start, length, value)
            Return Not String.Equals(beforeText, state.Text, StringComparison.Ordinal)
        End Function
    End Class
End Namespace
