' Turns a whole text string into a read-only list of syntax spans.
Namespace TextInput

    Friend Interface IMASTextSyntaxHighlighter

        Function GetSpans(ByVal text As String) As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan)

    End Interface

End Namespace
