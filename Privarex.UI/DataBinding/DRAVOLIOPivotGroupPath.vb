' Turns a list of grouping values into a cleaned pivot path with a readable label and an escaped
' key, and writes a pivot snapshot as delimited text. Path segments are cleaned once in the
' constructor, and the label and key are derived from those cleaned segments and never recomputed.
' Export snapshots copy their inputs into read-only lists. The writer walks the snapshot's row and
' column keys in order, looks up each cell by exact key match, and adds optional total rows and
' columns. Drilldown entries carry one source item with its row and column keys and its value.
Namespace DataBinding
''' <summary>
''' Immutable path of one or more grouping segments; two paths whose cleaned segments match give the
''' same StableKey.
''' </summary>
Friend NotInheritable Class DRAVOLIOPivotGroupPath
    Private ReadOnly _segments As IReadOnlyList(Of String)

    Friend Sub New(segments As IEnumerable(Of Object))
        Dim list As New List(Of String)()
        If segments IsNot Nothing Then
            For Each segment As Object In segments
                Dim normalized As String = NormalizeSegment(segment)
                If normalized.Length > 0 Then list.Add(normalized)
            Next
        End If
        ' A null or empty input still yields a one-segment path, so Depth is at least 1 and the
        ' label and key are never empty.
        If list.Count = 0 Then list.Add("(blank)")
        _segments = New ObjectModel.ReadOnlyCollection(Of String)(list)
        ' Label and key are computed once here from the read-only copy, so they always agree with
        ' Segments.
        DisplayLabel = BuildDisplayLabel(_segments)
        StableKey = BuildStableKey(_segments)
    End Sub

    Friend ReadOnly Property Segments As IReadOnlyList(Of String)
        Get
            Return _segments
        End Get
    End Property

    Friend ReadOnly Property DisplayLabel As String

    Friend ReadOnly Property StableKey As String

    Friend ReadOnly Property Depth As Integer
        Get
            Return _segments.Count
        End Get
    End Property

    ''' <summary>
    ''' Convenience for callers with a fixed number of levels; Create("North", "Retail") gives a
    ''' path of depth 2.
    ''' </summary>
    Friend Shared Function Create(ParamArray segments() As Object) As DRAVOLIOPivotGroupPath
        Return New DRAVOLIOPivotGroupPath(segments)
    End Function

    Private Shared Function NormalizeSegment(value As Object) As String
        ' Non-string values are formatted with the current culture, so the same number can yield a
        ' different segment, and a different StableKey, under another culture setting. For
        ' example, "  North\r\nRegion " is trimmed and its line break replaced to give "North
        ' Region", and then the loop collapses the double space to "North Region".
        Dim result As String = Convert.ToString(value, System.Globalization.CultureInfo.CurrentCulture)
        result = (If(result, String.Empty)).Trim()
        result = result.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
        While result.Contains("  ")
            result = result.Replace("  ", " ")
        End While
        If result.Length = 0 Then result = "(blank)"
        ' Segments are capped at 72 characters, so two values that share their first 72 characters
        ' become the same segment.
        If result.Length > 72 Then result = result.Substring(0, 72)
        Return result
    End Function

    Private Shared Function BuildDisplayLabel(segments As IReadOnlyList(Of String)) As String
        ' Segments are joined as they are, so ("A", "B") gives "A / B"; this label is for display,
        ' while StableKey escapes its content.
        Return String.Join(" / ", segments)
    End Function

    Private Shared Function BuildStableKey(segments As IReadOnlyList(Of String)) As String
        Dim builder As New System.Text.StringBuilder()
        For i As Integer = 0 To segments.Count - 1
            ' Segments are separated by | and each is escaped first, so the separator can't appear
            ' inside a segment.
            If i > 0 Then builder.Append("|")
            builder.Append(EscapeStableSegment(segments(i)))
        Next
        Return builder.ToString()
    End Function

    Private Shared Function EscapeStableSegment(segment As String) As String
        ' Backslash is doubled before | becomes \p, so a literal backslash followed by p can't be
        ' mistaken for an escaped bar. Segments "A|B" and "C\D" give the key A\pB|C\\D.
        Return (If(segment, String.Empty)).Replace("\", "\\").Replace("|", "\p")
    End Function
End Class

''' <summary>
''' Links one source item to the row and column keys and the value it contributed; the stable key is
''' trimmed and null keys become empty strings.
''' </summary>
Friend NotInheritable Class DRAVOLIOPivotDrilldownEntry
    Friend Sub New(stableKey As String, item As Object, rowKey As String, columnKey As String, value As Decimal)
        Me.StableKey = (If(stableKey, String.Empty)).Trim()
        Me.Item = item
        Me.RowKey = If(rowKey, String.Empty)
        Me.ColumnKey = If(columnKey, String.Empty)
        Me.Value = value
    End Sub

    Friend ReadOnly Property StableKey As String

    Friend ReadOnly Property Item As Object

    Friend ReadOnly Property RowKey As String

    Friend ReadOnly Property ColumnKey As String

    Friend ReadOnly Property Value As Decimal
End Class

Friend NotInheritable Class DRAVOLIOPivotExportCell
    Friend Sub New(rowKey As String, columnKey As String, value As Decimal)
        Me.RowKey = If(rowKey, String.Empty)
        Me.ColumnKey = If(columnKey, String.Empty)
        Me.Value = value
    End Sub

    Friend ReadOnly Property RowKey As String

    Friend ReadOnly Property ColumnKey As String

    Friend ReadOnly Property Value As Decimal
End Class

''' <summary>
''' Each input sequence is copied into a new list, so later changes to the caller's collections
''' don't reach the snapshot; null inputs give empty lists.
''' </summary>
Friend NotInheritable Class DRAVOLIOPivotExportSnapshot
    Friend Sub New(rows As IEnumerable(Of String), columns As IEnumerable(Of String), cells As IEnumerable(Of DRAVOLIOPivotExportCell), grandTotal As Decimal)
        Me.Rows = New ObjectModel.ReadOnlyCollection(Of String)(If(rows Is Nothing, New List(Of String)(), New List(Of String)(rows)))
        Me.Columns = New ObjectModel.ReadOnlyCollection(Of String)(If(columns Is Nothing, New List(Of String)(), New List(Of String)(columns)))
        Me.Cells = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOPivotExportCell)(If(cells Is Nothing, New List(Of DRAVOLIOPivotExportCell)(), New List(Of DRAVOLIOPivotExportCell)(cells)))
        Me.GrandTotal = grandTotal
    End Sub

    Friend ReadOnly Property Rows As IReadOnlyList(Of String)

    Friend ReadOnly Property Columns As IReadOnlyList(Of String)

    Friend ReadOnly Property Cells As IReadOnlyList(Of DRAVOLIOPivotExportCell)

    ''' <summary>
    ''' Supplied by the caller; the writer prints this value as given and does not sum the cells.
    ''' </summary>
    Friend ReadOnly Property GrandTotal As Decimal
End Class

Friend NotInheritable Class DRAVOLIOPivotDelimitedExportOptions
    ''' <summary>
    ''' Defaults produce comma-separated output with both a Row Total column and a Column Total row.
    ''' </summary>
    Friend Sub New(Optional delimiter As Char = ","c, Optional includeRowTotals As Boolean = True, Optional includeColumnTotals As Boolean = True)
        Me.Delimiter = delimiter
        Me.IncludeRowTotals = includeRowTotals
        Me.IncludeColumnTotals = includeColumnTotals
    End Sub

    Friend ReadOnly Property Delimiter As Char

    Friend ReadOnly Property IncludeRowTotals As Boolean

    Friend ReadOnly Property IncludeColumnTotals As Boolean

    Friend Shared Function CreateDefault() As DRAVOLIOPivotDelimitedExportOptions
        Return New DRAVOLIOPivotDelimitedExportOptions()
    End Function
End Class

Friend NotInheritable Class DRAVOLIOPivotDelimitedExportWriter
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Output is a header row, then one line per row key, then an optional totals line; every line
    ''' ends with the newline that AppendLine adds.
    ''' </summary>
    Friend Shared Function CreateDelimitedText(snapshot As DRAVOLIOPivotExportSnapshot, Optional options As DRAVOLIOPivotDelimitedExportOptions = Nothing) As String
        ' A missing options argument falls back to defaults before the snapshot check, and a null
        ' snapshot gives an empty string instead of an exception.
        If options Is Nothing Then options = DRAVOLIOPivotDelimitedExportOptions.CreateDefault()
        If snapshot Is Nothing Then Return String.Empty

        Dim delimiter As Char = options.Delimiter
        Dim builder As New System.Text.StringBuilder()

        ' The empty corner cell lines up the header's column keys above the value columns.
        AppendCell(builder, "", delimiter)
        For Each columnKey As String In snapshot.Columns
            builder.Append(delimiter)
            AppendCell(builder, columnKey, delimiter)
        Next
        If options.IncludeRowTotals Then
            builder.Append(delimiter)
            AppendCell(builder, "Row Total", delimiter)
        End If
        builder.AppendLine()

        For Each rowKey As String In snapshot.Rows
            AppendCell(builder, rowKey, delimiter)
            Dim rowTotal As Decimal = 0D
            For Each columnKey As String In snapshot.Columns
                ' A row and column pair with no matching cell counts as 0, both in the output and
                ' in the row total.
                Dim value As Decimal = FindCellValue(snapshot, rowKey, columnKey)
                rowTotal += value
                builder.Append(delimiter)
                AppendCell(builder, FormatDecimal(value), delimiter)
            Next
            If options.IncludeRowTotals Then
                builder.Append(delimiter)
                AppendCell(builder, FormatDecimal(rowTotal), delimiter)
            End If
            builder.AppendLine()
        Next

        ' Column totals are summed over the row keys in Rows only, so cells whose row key isn't
        ' listed there are left out.
        If options.IncludeColumnTotals Then
            AppendCell(builder, "Column Total", delimiter)
            For Each columnKey As String In snapshot.Columns
                Dim columnTotal As Decimal = 0D
                For Each rowKey As String In snapshot.Rows
                    columnTotal += FindCellValue(snapshot, rowKey, columnKey)
                Next
                builder.Append(delimiter)
                AppendCell(builder, FormatDecimal(columnTotal), delimiter)
            Next
            ' The corner grand total appears only when both kinds of totals are enabled, and it is
            ' read from snapshot.GrandTotal rather than computed from the printed totals.
            If options.IncludeRowTotals Then
                builder.Append(delimiter)
                AppendCell(builder, FormatDecimal(snapshot.GrandTotal), delimiter)
            End If
            builder.AppendLine()
        End If

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Scans the cells linearly for each lookup and returns the first cell whose row and column
    ''' keys match by case-sensitive ordinal comparison. Null cells are skipped, and any duplicates
    ''' after the first match are ignored.
    ''' </summary>
    Private Shared Function FindCellValue(snapshot As DRAVOLIOPivotExportSnapshot, rowKey As String, columnKey As String) As Decimal
        For Each cell As DRAVOLIOPivotExportCell In snapshot.Cells
            If cell IsNot Nothing AndAlso String.Equals(cell.RowKey, rowKey, StringComparison.Ordinal) AndAlso String.Equals(cell.ColumnKey, columnKey, StringComparison.Ordinal) Then Return cell.Value
        Next
        Return 0D
    End Function

    Private Shared Function FormatDecimal(value As Decimal) As String
        ' The 29 optional digits cover Decimal's full scale, so trailing zeros are dropped without
        ' rounding, and the invariant culture always writes a period: 12.50 gives "12.5" and 3.000
        ' gives "3".
        Return value.ToString("0.#############################", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AppendCell(builder As System.Text.StringBuilder, value As String, delimiter As Char)
        Dim outputValue As String = If(value, String.Empty)
        Dim quote As Char = ControlChars.Quote
        ' A value is quoted only when it contains the delimiter, a double quote, CR or LF, and
        ' embedded quotes are doubled, so He said "hi" is written as "He said ""hi""".
        If outputValue.IndexOf(delimiter) < 0 AndAlso outputValue.IndexOf(quote) < 0 AndAlso outputValue.IndexOf(ControlChars.Cr) < 0 AndAlso outputValue.IndexOf(ControlChars.Lf) < 0 Then
            builder.Append(outputValue)
            Return
        End If
        builder.Append(quote)
        builder.Append(outputValue.Replace(quote.ToString(), quote.ToString() & quote.ToString()))
        builder.Append(quote)
    End Sub
End Class
End Namespace
