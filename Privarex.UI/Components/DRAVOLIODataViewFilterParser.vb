' Turns free-form filter text into a plan of tokens. The text is split on whitespace outside
' double quotes. Each piece becomes a column-scoped token when it reads as key, operator, value
' with a plausible key; otherwise it becomes an unscoped Contains token holding the whole piece.
' Empty input, or input that yields no tokens, returns the shared empty plan.
Imports System.Text

Namespace Components

    ''' <summary>
    ''' Parses DataGrid filter text into structured candidate tokens.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataViewFilterParser

        ''' <summary>
        ''' Order matters: two-character operators come before their one-character prefixes, so
        ''' "age&gt;=5" yields "&gt;=" with value "5" instead of "&gt;" with value "=5".
        ''' </summary>
        Private Shared ReadOnly Operators As String() = {
            ">=",
            "<=",
            "!=",
            "=",
            ">",
            "<",
            ":"
        }

        Private Sub New()
        End Sub

        Friend Shared Function Parse(filterText As String) As DRAVOLIODataViewFilterPlan
            Dim value As String = (If(filterText, String.Empty)).Trim()
            If value.Length = 0 Then
                Return DRAVOLIODataViewFilterPlan.Empty
            End If

            Dim tokens As New List(Of DRAVOLIODataViewFilterToken)()
            For Each rawToken As String In Tokenize(value)
                Dim token As DRAVOLIODataViewFilterToken = ParseToken(rawToken)
                If token IsNot Nothing Then
                    tokens.Add(token)
                End If
            Next

            If tokens.Count = 0 Then
                Return DRAVOLIODataViewFilterPlan.Empty
            End If

            Return New DRAVOLIODataViewFilterPlan(tokens)
        End Function

        ''' <summary>
        ''' Returns Nothing only for a blank piece; any other piece yields a token.
        ''' </summary>
        Private Shared Function ParseToken(rawToken As String) As DRAVOLIODataViewFilterToken
            Dim value As String = (If(rawToken, String.Empty)).Trim()
            If value.Length = 0 Then
                Return Nothing
            End If

            ' Only the first occurrence of each operator is looked at. The index check skips an
            ' operator that is missing or sits at the very start, and the end check skips one with
            ' nothing after it. "price>=10" gives key "price", value "10" and GreaterThanOrEqual,
            ' while ">=10" becomes an unscoped search for ">=10".
            For Each op As String In Operators
                Dim index As Integer = value.IndexOf(op, System.StringComparison.Ordinal)
                If index <= 0 OrElse index + op.Length >= value.Length Then
                    Continue For
                End If

                Dim columnText As String = value.Substring(0, index).Trim()
                Dim valueText As String = value.Substring(index + op.Length).Trim()
                If columnText.Length = 0 OrElse valueText.Length = 0 OrElse
                   Not LooksLikeColumnKey(columnText) Then
                    Continue For
                End If

                ' A ":" directly followed by "//" does not scope a column, so a piece shaped like
                ' a scheme followed by :// stays an unscoped search.
                If String.Equals(op, ":", System.StringComparison.Ordinal) AndAlso
                   valueText.StartsWith("//", System.StringComparison.Ordinal) Then
                    Continue For
                End If

                Return New DRAVOLIODataViewFilterToken(
                    DRAVOLIODataGridColumn.NormalizeKey(columnText),
                    valueText,
                    ResolveOperator(op),
                    True)
            Next

            ' No operator produced a valid key and value, so the whole piece, with its quotes
            ' already removed, is searched across all visible columns.
            Return New DRAVOLIODataViewFilterToken(
                String.Empty,
                value,
                DRAVOLIODataViewFilterOperator.Contains,
                False)
        End Function

        ''' <summary>
        ''' A key must start with a letter or underscore and hold only letters, digits, underscore,
        ''' hyphen or dot. This keeps a piece like "3&gt;2" from being scoped: its key "3" fails,
        ''' and the piece becomes a plain search.
        ''' </summary>
        Private Shared Function LooksLikeColumnKey(value As String) As Boolean
            Dim text As String = (If(value, String.Empty)).Trim()
            If text.Length = 0 Then
                Return False
            End If

            Dim first As Char = text(0)
            If Not Char.IsLetter(first) AndAlso first <> "_"c Then
                Return False
            End If

            For Each ch As Char In text
                If Not Char.IsLetterOrDigit(ch) AndAlso
                   ch <> "_"c AndAlso
                   ch <> "-"c AndAlso
                   ch <> "."c Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function ResolveOperator(operatorText As String) As DRAVOLIODataViewFilterOperator
            Select Case operatorText
                Case ":"
                    Return DRAVOLIODataViewFilterOperator.Contains
                Case "="
                    Return DRAVOLIODataViewFilterOperator.Equals
                Case "!="
                    Return DRAVOLIODataViewFilterOperator.NotEquals
                Case ">"
                    Return DRAVOLIODataViewFilterOperator.GreaterThan
                Case ">="
                    Return DRAVOLIODataViewFilterOperator.GreaterThanOrEqual
                Case "<"
                    Return DRAVOLIODataViewFilterOperator.LessThan
                Case "<="
                    Return DRAVOLIODataViewFilterOperator.LessThanOrEqual
                Case Else
                    Return DRAVOLIODataViewFilterOperator.Contains
            End Select
        End Function

        ''' <summary>
        ''' A double quote flips quoting and is itself dropped, so a quoted "first name" stays one
        ''' piece, and quotes may sit mid-piece, as in name:"a b", which gives the piece name:a b.
        ''' An unclosed quote keeps the rest of the text in one piece.
        ''' </summary>
        Private Shared Function Tokenize(text As String) As IEnumerable(Of String)
            Dim tokens As New List(Of String)()
            Dim current As New StringBuilder()
            Dim inQuotes As Boolean

            For Each ch As Char In text
                If ch = """"c Then
                    inQuotes = Not inQuotes
                ElseIf Char.IsWhiteSpace(ch) AndAlso Not inQuotes Then
                    AddToken(tokens, current)
                Else
                    current.Append(ch)
                End If
            Next

            AddToken(tokens, current)
            Return tokens
        End Function

        ''' <summary>
        ''' Trims the piece and discards it when empty, so runs of whitespace add nothing; the
        ''' builder is cleared for reuse either way.
        ''' </summary>
        Private Shared Sub AddToken(tokens As IList(Of String), current As StringBuilder)
            If current Is Nothing Then
                Return
            End If

            Dim value As String = current.ToString().Trim()
            If value.Length > 0 Then
                tokens.Add(value)
            End If

            current.Clear()
        End Sub

    End Class

End Namespace
