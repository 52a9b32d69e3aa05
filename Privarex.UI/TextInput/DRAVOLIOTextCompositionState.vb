Namespace TextInput
    ''' <summary>
    ''' The IME composition in progress: its uncommitted text and the selection inside it. Each
    ''' method returns True when the composition changed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCompositionState
        Friend Property IsActive As Boolean
        Friend Property Text As String = String.Empty

        Friend Function BeginComposition(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
            Dim wasActive As Boolean = IsActive
            IsActive = True
            Return Assign(value, selectionStart, selectionLength) OrElse Not wasActive
        End Function

        ''' <summary>
        ''' An update without a begin starts the composition.
        ''' </summary>
        Friend Function UpdateComposition(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
            Return BeginComposition(value, selectionStart, selectionLength)
        End Function

        Friend Function CancelComposition() As Boolean
            If Not IsActive Then Return False
            IsActive = False
            Assign(String.Empty, 0, 0)
            Return True
        End Function

        ''' <summary>
        ''' The text to commit: the given text when there is one, otherwise the current composition
        ''' text. The composition itself is left as it is.
        ''' </summary>
        Friend Function TakeCommitText(committedText As String) As String
            If committedText IsNot Nothing Then Return committedText
            Return If(IsActive, Text, String.Empty)
        End Function

        Private Function Assign(value As String, selectionStart As Integer, selectionLength As Integer) As Boolean
            Dim normalized As String = If(value, String.Empty)
            Dim start As Integer = Math.Max(0, Math.Min(selectionStart, normalized.Length))
            Dim length As Integer = Math.Max(0, Math.Min(selectionLength, normalized.Length - start))
            Dim changed As Boolean = Not String.Equals(Text, normalized, StringComparison.Ordinal) OrElse
                                     SelectionStart <> start OrElse SelectionLength <> length
            Text = normalized
            Return changed
        End Function
    End Class
End Namespace
