Namespace TextInput
    ''' <summary>
    ''' One logical line of a document: where it starts in the text and how long it is, without its
    ''' line break.
    ''' </summary>
    Friend Structure DRAVOLIOTextLineRange
        Friend Sub New(startIndex As Integer, length As Integer)
            Me.StartIndex = startIndex
            Me.Length = length
        End Sub

        Friend ReadOnly Property StartIndex As Integer
        Friend ReadOnly Property Length As Integer

        Friend Function GetText(documentText As String) As String
            Dim value As String = If(documentText, String.Empty)
            If StartIndex >= value.Length OrElse Length <= 0 Then Return String.Empty
            Return value.Substring(StartIndex, Math.Min(Length, value.Length - StartIndex))
        End Function
    End Structure
End Namespace
