' Turns a range of a data view's visible rows into delimited clipboard text. BuildVisibleRange
' normalizes the row range and asks ResolveColumns for the columns to copy. It optionally writes a
' header line, then renders each row through ResolveCellText and FormatLine, which escapes every
' cell for the chosen delimiter. The profile decides headers, delimiter, raw or formatted values
' and whether hidden columns are dropped, and the view's culture snapshot is passed to all value
' formatting.
Imports System.Text

Namespace Components
''' <summary>
''' Builds clipboard text from visible cell ranges and explicit profile policy.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridClipboardBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty string when there is no view, no visible rows, an empty row range or no
    ''' columns to copy. Otherwise lines are joined by Environment.NewLine with no trailing line
    ''' break.
    ''' </summary>
    Friend Shared Function BuildVisibleRange(view As DRAVOLIODataView,
                                             rowStart As Integer,
                                             rowEnd As Integer,
                                             columnStart As Integer,
                                             columnEnd As Integer,
                                             includeAllVisibleColumns As Boolean,
                                             profile As DRAVOLIODataGridClipboardProfile) As String
        If view Is Nothing Then Return String.Empty
        If view.VisibleRowCount <= 0 Then Return String.Empty

        Dim resolvedProfile As DRAVOLIODataGridClipboardProfile = If(profile, DRAVOLIODataGridClipboardProfile.FormattedTsv)
        Dim culture As DRAVOLIODataViewCultureSnapshot = view.CultureSnapshot
        ' Start and end may come in either order and are clamped to the visible rows. rowStart 5
        ' and rowEnd 2 with four visible rows copies rows 2 to 3, while two negative bounds leave
        ' the end below the start and give empty text.
        Dim normalizedRowStart As Integer = Math.Max(0, Math.Min(rowStart, rowEnd))
        Dim normalizedRowEnd As Integer = Math.Min(view.VisibleRowCount - 1, Math.Max(rowStart, rowEnd))
        If normalizedRowEnd < normalizedRowStart Then Return String.Empty

        Dim columns As List(Of DRAVOLIODataGridColumn) = ResolveColumns(view, columnStart, columnEnd, includeAllVisibleColumns, resolvedProfile.VisibleColumnsOnly)
        If columns.Count = 0 Then Return String.Empty

        Dim lines As New List(Of String)
        If resolvedProfile.IncludeHeaders Then
            Dim headerValues As New List(Of String)
            For Each column As DRAVOLIODataGridColumn In columns
                headerValues.Add(If(column.HeaderText, String.Empty))
            Next
            lines.Add(FormatLine(headerValues, resolvedProfile.Delimiter))
        End If

        For visibleRowIndex As Integer = normalizedRowStart To normalizedRowEnd
            Dim row As DRAVOLIODataGridRow = view.GetVisibleRow(visibleRowIndex)
            ' Null rows are skipped, so the output can hold fewer lines than the range spans.
            If row Is Nothing Then Continue For

            Dim cellValues As New List(Of String)
            For Each column As DRAVOLIODataGridColumn In columns
                cellValues.Add(ResolveCellText(row, column, resolvedProfile.ValueMode, culture))
            Next

            lines.Add(FormatLine(cellValues, resolvedProfile.Delimiter))
        Next

        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Walks columns in the view's column order and keeps those that pass both filters. The range
    ''' is compared against the absolute column index, hidden columns included, and is ignored when
    ''' includeAllVisibleColumns is True. A start past the last column selects nothing.
    ''' </summary>
    Private Shared Function ResolveColumns(view As DRAVOLIODataView,
                                           columnStart As Integer,
                                           columnEnd As Integer,
                                           includeAllVisibleColumns As Boolean,
                                           visibleColumnsOnly As Boolean) As List(Of DRAVOLIODataGridColumn)
        Dim ordered As New List(Of DRAVOLIODataGridColumn)
        If view Is Nothing OrElse view.Columns.Count = 0 Then Return ordered

        Dim normalizedColumnStart As Integer = Math.Max(0, Math.Min(columnStart, columnEnd))
        Dim normalizedColumnEnd As Integer = Math.Min(view.Columns.Count - 1, Math.Max(columnStart, columnEnd))

        For columnIndex As Integer = 0 To view.Columns.Count - 1
            Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
            If column Is Nothing Then Continue For
            If visibleColumnsOnly AndAlso Not column.IsVisible Then Continue For
            If Not includeAllVisibleColumns AndAlso (columnIndex < normalizedColumnStart OrElse columnIndex > normalizedColumnEnd) Then Continue For
            ordered.Add(column)
        Next

        Return ordered
    End Function

    Private Shared Function ResolveCellText(row As DRAVOLIODataGridRow,
                                            column As DRAVOLIODataGridColumn,
                                            valueMode As DRAVOLIODataGridClipboardValueMode,
                                            culture As DRAVOLIODataViewCultureSnapshot) As String
        If row Is Nothing OrElse column Is Nothing Then Return String.Empty

        ' Raw mode reads the stored value by column key and formats it here; any other mode takes
        ' the row's own text for the column.
        If valueMode = DRAVOLIODataGridClipboardValueMode.Raw Then
            Return FormatRawValue(row.GetValue(column.Key), culture)
        End If

        Return row.GetText(column, culture)
    End Function

    Private Shared Function FormatRawValue(value As Object, culture As DRAVOLIODataViewCultureSnapshot) As String
        If value Is Nothing Then Return String.Empty

        Dim formattable As IFormattable = TryCast(value, IFormattable)
        If formattable IsNot Nothing Then
            ' Formattable values use their default format with the snapshot's format culture,
            ' falling back to the invariant snapshot when no culture was supplied.
            Return formattable.ToString(Nothing, (If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)).FormatCulture)
        End If

        Return Convert.ToString(value, (If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)).FormatCulture)
    End Function

    Private Shared Function FormatLine(values As IEnumerable(Of String), delimiter As DRAVOLIODataGridClipboardDelimiter) As String
        ' Every delimiter other than Comma produces tab-separated output.
        Dim separator As String = If(delimiter = DRAVOLIODataGridClipboardDelimiter.Comma, ",", vbTab)
        Dim builder As New StringBuilder()
        Dim first As Boolean = True
        For Each value As String In values
            If Not first Then builder.Append(separator)
            builder.Append(EscapeCell(value, delimiter))
            first = False
        Next
        Return builder.ToString()
    End Function

    Private Shared Function EscapeCell(value As String, delimiter As DRAVOLIODataGridClipboardDelimiter) As String
        Dim resolved As String = If(value, String.Empty)
        If delimiter = DRAVOLIODataGridClipboardDelimiter.Comma Then
            ' Comma mode quotes like CSV: a cell holding a quote, comma, CR or LF is wrapped in
            ' quotes with inner quotes doubled, so He said "hi" becomes "He said ""hi""".
            Dim requiresQuotes As Boolean = resolved.IndexOf("""", StringComparison.Ordinal) >= 0 _
                OrElse resolved.IndexOf(",", StringComparison.Ordinal) >= 0 _
                OrElse resolved.IndexOf(ControlChars.Cr) >= 0 _
                OrElse resolved.IndexOf(ControlChars.Lf) >= 0
            Dim escaped As String = resolved.Replace("""", """""")
            Return If(requiresQuotes, """" & escaped & """", escaped)
        End If

        ' Tab mode has no quoting, so tabs and line breaks become spaces to keep each cell in one
        ' column and each row on one line.
        Return resolved.Replace(ControlChars.Tab, " "c).Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c)
    End Function

End Class
End Namespace
