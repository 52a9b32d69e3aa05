Namespace TextInput
    ''' <summary>
    ''' Caret and selection moves on a text input state. Moves never split a surrogate pair. Each
    ''' method returns True when caret, selection or anchor changed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputNavigator

        Friend Function SetCaret(state As DRAVOLIOTextInputState, index As Integer) As Boolean
            If state Is Nothing Then Return False
            Dim target As Integer = SnapToCharacter(state.Text, index)
            Return Apply(state, target, target, 0, -1)
        End Function

        Friend Function SelectAll(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing Then Return False
            Return Apply(state, state.Text.Length, 0, state.Text.Length, -1)
        End Function

        ''' <summary>
        ''' Selects length characters from start (both clamped); the caret goes to the end of the
        ''' selection.
        ''' </summary>
        Friend Function SetSelection(state As DRAVOLIOTextInputState, start As Integer, length As Integer) As Boolean
            If state Is Nothing Then Return False
            Dim safeStart As Integer = SnapToCharacter(state.Text, start)
            Dim safeEnd As Integer = SnapToCharacter(state.Text, safeStart + Math.Max(0, length))
            Return Apply(state, safeEnd, safeStart, safeEnd - safeStart, -1)
        End Function

        Friend Function ClearSelection(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing Then Return False
            Return Apply(state, state.CaretIndex, state.CaretIndex, 0, -1)
        End Function

        ''' <summary>
        ''' Starts a pointer selection gesture: caret and anchor at index, nothing selected.
        ''' </summary>
        Friend Function BeginSelection(state As DRAVOLIOTextInputState, index As Integer) As Boolean
            If state Is Nothing Then Return False
            Dim target As Integer = SnapToCharacter(state.Text, index)
            Return Apply(state, target, target, 0, target)
        End Function

        Friend Function EndSelectionGesture(state As DRAVOLIOTextInputState) As Boolean
            If state Is Nothing OrElse state.SelectionAnchor < 0 Then Return False
            Return Apply(state, state.CaretIndex, state.SelectionStart, state.SelectionLength, -1)
        End Function

        ''' <summary>
        ''' Selects from the anchor to index with the caret at index. The anchor is the gesture
        ''' anchor when one is active, otherwise the selection end opposite the caret.
        ''' </summary>
        Friend Function ExtendSelectionTo(state As DRAVOLIOTextInputState, index As Integer) As Boolean
            If state Is Nothing Then Return False
            Dim target As Integer = SnapToCharacter(state.Text, index)
            Dim anchor As Integer = ResolveAnchor(state)
            Dim start As Integer = Math.Min(anchor, target)
            Return Apply(state, target, start, Math.Abs(target - anchor), state.SelectionAnchor)
        End Function

        ''' <summary>
        ''' Moves by delta characters. Without extension an existing selection collapses to its edge
        ''' in the direction of the move instead.
        ''' </summary>
        Friend Function MoveHorizontal(state As DRAVOLIOTextInputState, delta As Integer, extendSelection As Boolean) As Boolean
            If state Is Nothing OrElse delta = 0 Then Return False
            If Not extendSelection AndAlso state.HasSelection Then
                Return SetCaret(state, If(delta < 0, state.SelectionStart, state.SelectionEnd))
            End If

            Dim target As Integer = state.CaretIndex
            For i As Integer = 1 To Math.Abs(delta)
                target = If(delta < 0, PreviousCharacter(state.Text, target), NextCharacter(state.Text, target))
            Next
            Return MoveTo(state, target, extendSelection)
        End Function

        Friend Function MoveTo(state As DRAVOLIOTextInputState, target As Integer, extendSelection As Boolean) As Boolean
            If state Is Nothing Then Return False
            If extendSelection Then Return ExtendSelectionTo(state, target)
            Return SetCaret(state, target)
        End Function

        Friend Function MoveToPreviousWord(state As DRAVOLIOTextInputState, extendSelection As Boolean) As Boolean
            If state Is Nothing Then Return False
            Return MoveTo(state, FindPreviousWordStart(state.Text, state.CaretIndex), extendSelection)
        End Function

        Friend Function MoveToNextWord(state As DRAVOLIOTextInputState, extendSelection As Boolean) As Boolean
            If state Is Nothing Then Return False
            Return MoveTo(state, FindNextWordStart(state.Text, state.CaretIndex), extendSelection)
        End Function

        ''' <summary>
        ''' Selects the word (or the run of spaces or punctuation) at index.
        ''' </summary>
        Friend Function SelectWordAt(state As DRAVOLIOTextInputState, index As Integer) As Boolean
            If state Is Nothing Then Return False
            Dim text As String = state.Text
            If text.Length = 0 Then Return SetCaret(state, 0)

            Dim probe As Integer = Math.Max(0, Math.Min(index, text.Length - 1))
            ' A click just after the last character of a word selects that word.
            If probe > 0 AndAlso index < text.Length AndAlso Not IsWordChar(text(probe)) AndAlso IsWordChar(text(probe - 1)) Then
                probe -= 1
            End If
            Dim cls As Integer = CharClass(text(probe))
            Dim start As Integer = probe
            While start > 0 AndAlso CharClass(text(start - 1)) = cls
                start -= 1
            End While
            Dim finish As Integer = probe + 1
            While finish < text.Length AndAlso CharClass(text(finish)) = cls
                finish += 1
            End While
            Return Apply(state, finish, start, finish - start, -1)
        End Function

#Region "Boundaries"
        ''' <summary>
        ''' Start of the word before index: skips separators backwards, then the word.
        ''' </summary>
        Friend Shared Function FindPreviousWordStart(text As String, index As Integer) As Integer
            Dim value As String = If(text, String.Empty)
            Dim i As Integer = Math.Max(0, Math.Min(index, value.Length))
            While i > 0 AndAlso Not IsWordChar(value(i - 1))
                i -= 1
            End While
            While i > 0 AndAlso IsWordChar(value(i - 1))
                i -= 1
            End While
            Return i
        End Function

        ''' <summary>
        ''' Start of the next word after index: skips the current word, then separators.
        ''' </summary>
        Friend Shared Function FindNextWordStart(text As String, index As Integer) As Integer
            Dim value As String = If(text, String.Empty)
            Dim i As Integer = Math.Max(0, Math.Min(index, value.Length))
            While i < value.Length AndAlso IsWordChar(value(i))
                i += 1
            End While
            While i < value.Length AndAlso Not IsWordChar(value(i))
                i += 1
            End While
            Return i
        End Function

        Friend Shared Function PreviousCharacter(text As String, index As Integer) As Integer
            Dim value As String = If(text, String.Empty)
            Dim i As Integer = Math.Max(0, Math.Min(index, value.Length))
            If i = 0 Then Return 0
            If i >= 2 AndAlso Char.IsLowSurrogate(value(i - 1)) AndAlso Char.IsHighSurrogate(value(i - 2)) Then Return i - 2
            Return i - 1
        End Function

        Friend Shared Function NextCharacter(text As String, index As Integer) As Integer
            Dim value As String = If(text, String.Empty)
            Dim i As Integer = Math.Max(0, Math.Min(index, value.Length))
            If i >= value.Length Then Return value.Length
            If i + 1 < value.Length AndAlso Char.IsHighSurrogate(value(i)) AndAlso Char.IsLowSurrogate(value(i + 1)) Then Return i + 2
            Return i + 1
        End Function

        ''' <summary>
        ''' Clamps index into the text and moves it off the middle of a surrogate pair.
        ''' </summary>
        Friend Shared Function SnapToCharacter(text As String, index As Integer) As Integer
            Dim value As String = If(text, String.Empty)
            Dim i As Integer = Math.Max(0, Math.Min(index, value.Length))
            If i > 0 AndAlso i < value.Length AndAlso Char.IsLowSurrogate(value(i)) AndAlso Char.IsHighSurrogate(value(i - 1)) Then Return i - 1
            Return i
        End Function

        Private Shared Function IsWordChar(ch As Char) As Boolean
            Return Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse Char.IsSurrogate(ch) OrElse
                   Char.GetUnicodeCategory(ch) = Globalization.UnicodeCategory.NonSpacingMark
        End Function

        Private Shared Function CharClass(ch As Char) As Integer
            If IsWordChar(ch) Then Return 0
            If Char.IsWhiteSpace(ch) Then Return 1
            Return 2
        End Function
#End Region

        Private Shared Function ResolveAnchor(state As DRAVOLIOTextInputState) As Integer
            If state.SelectionAnchor >= 0 Then Return state.SelectionAnchor
            If Not state.HasSelection Then Return state.CaretIndex
            Return If(state.CaretIndex = state.SelectionStart, state.SelectionEnd, state.SelectionStart)
        End Function

        Private Shared Function Apply(state As DRAVOLIOTextInputState, caret As Integer, start As Integer, length As Integer, anchor As Integer) As Boolean
            Dim beforeVersion As Integer = state.Version
            state.SetCaretAndSelection(caret, start, length, anchor)
            Return beforeVersion <> state.Version
        End Function
    End Class
End Namespace
