Namespace TextInput
    ''' <summary>
    ''' A text split into logical lines at line feeds, with fast lookup between text indices and
    ''' lines. Empty text has one empty line; text ending in a line feed has an empty last line.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMultilineDocument
        Private ReadOnly _lineStarts As List(Of Integer)

        Private Sub New(text As String, lineStarts As List(Of Integer))
            Me.Text = text
            _lineStarts = lineStarts
        End Sub

        Friend ReadOnly Property Text As String

        Friend ReadOnly Property LineCount As Integer
            Get
                Return _lineStarts.Count
            End Get
        End Property

        ''' <summary>
        ''' With normalizeLineEndings, CR LF and lone CR become LF first; otherwise only LF splits
        ''' lines.
        ''' </summary>
        Friend Shared Function FromText(text As String, normalizeLineEndings As Boolean) As DRAVOLIOTextMultilineDocument
            Dim value As String = If(text, String.Empty)
            If normalizeLineEndings AndAlso value.IndexOf(ChrW(13)) >= 0 Then
                value = value.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
            End If

            Dim starts As New List(Of Integer)() From {0}
            Dim index As Integer = value.IndexOf(ChrW(10))
            While index >= 0
                starts.Add(index + 1)
                index = value.IndexOf(ChrW(10), index + 1)
            End While
            Return New DRAVOLIOTextMultilineDocument(value, starts)
        End Function

        ''' <summary>
        ''' The line at lineIndex, clamped into the document.
        ''' </summary>
        Friend Function GetLine(lineIndex As Integer) As DRAVOLIOTextLineRange
            Dim line As Integer = Math.Max(0, Math.Min(lineIndex, _lineStarts.Count - 1))
            Dim start As Integer = _lineStarts(line)
            Dim finish As Integer = If(line + 1 < _lineStarts.Count, _lineStarts(line + 1) - 1, Text.Length)
            Return New DRAVOLIOTextLineRange(start, finish - start)
        End Function

        ''' <summary>
        ''' The line holding a text index (clamped); an index on a line feed belongs to the line it
        ''' ends.
        ''' </summary>
        Friend Function GetLineIndexFromTextIndex(textIndex As Integer) As Integer
            Dim index As Integer = Math.Max(0, Math.Min(textIndex, Text.Length))
            Dim found As Integer = _lineStarts.BinarySearch(index)
            If found >= 0 Then Return found
            Return (Not found) - 1
        End Function

        ''' <summary>
        ''' Text index of a line and column; both are clamped, the column to the line's length.
        ''' </summary>
        Friend Function GetTextIndexFromLineColumn(lineIndex As Integer, column As Integer) As Integer
            Dim line As DRAVOLIOTextLineRange = GetLine(lineIndex)
            Return line.StartIndex + Math.Max(0, Math.Min(column, line.Length))
        End Function
    End Class
End Namespace
