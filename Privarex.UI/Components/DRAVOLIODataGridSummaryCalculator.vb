' Computes the summary footer row for a data view by scanning its visible rows column by column.
' The first visible column always gets a row count. Each other visible column has its value type
' resolved, either from the declared type or from the first non-null value. That type selects a
' numeric total and average, a true/false tally or a date range. Values that fail conversion are
' reported back through the view's conversion-failure methods and left out of the aggregate.
' Parsing and formatting use the view's culture snapshot, and the conversion and format helpers
' fall back to the invariant snapshot when it is null.
Namespace Components
    Friend NotInheritable Class DRAVOLIODataGridSummaryCalculator

#Region "Description: Prevents calculator instantiation"
        Private Sub New()
        End Sub
#End Region


#Region "Description: Calculates summary row"
        ''' <summary>
        ''' Returns the empty row for a null view, for no visible rows or for no columns, and also
        ''' when no cell ended up with content.
        ''' </summary>
        Friend Shared Function Calculate(ByVal view As DRAVOLIODataView) As DRAVOLIODataGridSummaryRow
            If view Is Nothing Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Dim visibleRowCount = view.VisibleRowCount
            If visibleRowCount <= 0 OrElse view.Columns Is Nothing OrElse view.Columns.Count = 0 Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            ' Read once and passed to every helper, so all cells of one row use the same culture.
            Dim culture = view.CultureSnapshot
            ' Sized to all columns so each cell's position matches its column index. Hidden
            ' columns and columns without a summary leave Nothing in their slot.
            Dim cells(0 To view.Columns.Count - 1) As DRAVOLIODataGridSummaryCell
            Dim firstVisibleColumnIndex = ResolveFirstVisibleColumnIndex(view)

            For index = 0 To view.Columns.Count - 1
                Dim column = view.Columns(index)
                If column Is Nothing OrElse Not column.IsVisible Then Continue For

                ' The first visible column shows the count instead of an aggregate of its own
                ' values. With 1234 visible rows and an invariant-style culture it reads "Count
                ' 1,234".
                If index = firstVisibleColumnIndex Then
                    cells(index) = New DRAVOLIODataGridSummaryCell(
                        index,
                        column.Key,
                        "Count " & visibleRowCount.ToString("N0", culture.FormatCulture),
                        True,
                        False)
                Else
                    Dim summaryText = ResolveColumnSummaryText(view, column, visibleRowCount, culture)
                    ' Text, character and object columns, and columns with no convertible values,
                    ' give empty text and get no cell.
                    If summaryText.Length = 0 Then Continue For

                    cells(index) = New DRAVOLIODataGridSummaryCell(
                        index,
                        column.Key,
                        summaryText,
                        False,
                        IsNumericTypeCode(ResolveEffectiveTypeCode(view, column, visibleRowCount)))
                End If
            Next

            Dim row As New DRAVOLIODataGridSummaryRow(cells, visibleRowCount)
            If Not row.HasContent Then
                Return DRAVOLIODataGridSummaryRow.Empty
            End If

            Return row
        End Function
#End Region


#Region "Description: Resolves first visible column"
        Private Shared Function ResolveFirstVisibleColumnIndex(ByVal view As DRAVOLIODataView) As Integer
            If view Is Nothing OrElse view.Columns Is Nothing Then Return -1
            For index = 0 To view.Columns.Count - 1
                Dim column = view.Columns(index)
                If column IsNot Nothing AndAlso column.IsVisible Then Return index
            Next

            Return -1
        End Function
#End Region


#Region "Description: Resolves summary text for one column"
        ''' <summary>
        ''' Dispatches on the resolved type. Integral and floating types and Decimal are summarized
        ''' as sums, Boolean as a tally and DateTime as a range. Every other type produces empty
        ''' text.
        ''' </summary>
        Private Shared Function ResolveColumnSummaryText(ByVal view As DRAVOLIODataView, ByVal column As DRAVOLIODataGridColumn, ByVal visibleRowCount As Integer, ByVal culture As DRAVOLIODataViewCultureSnapshot) As String
            If view Is Nothing OrElse column Is Nothing OrElse visibleRowCount <= 0 Then
                Return String.Empty
            End If

            Dim effectiveTypeCode = ResolveEffectiveTypeCode(view, column, visibleRowCount)
            If IsNumericTypeCode(effectiveTypeCode) Then
                Return ResolveNumericSummaryText(view, column, visibleRowCount, culture)
            End If

            If effectiveTypeCode = TypeCode.Boolean Then
                Return ResolveBooleanSummaryText(view, column, visibleRowCount, culture)
            End If

            If effectiveTypeCode = TypeCode.DateTime Then
                Return ResolveDateSummaryText(view, column, visibleRowCount, culture)
            End If

            Return String.Empty
        End Function
#End Region


#Region "Description: Resolves effective value type of a column"
        ''' <summary>
        ''' A declared ValueTypeCode takes precedence. Otherwise the first visible row with a
        ''' non-null value decides, and Empty or DBNull codes are skipped. If every value is null,
        ''' the result is Empty, which yields no summary.
        ''' </summary>
        Private Shared Function ResolveEffectiveTypeCode(ByVal view As DRAVOLIODataView, ByVal column As DRAVOLIODataGridColumn, ByVal visibleRowCount As Integer) As TypeCode
            If column Is Nothing Then
                Return TypeCode.Empty
            End If

            If column.ValueTypeCode <> TypeCode.Empty Then
                Return column.ValueTypeCode
            End If

            For index = 0 To visibleRowCount - 1
                Dim row = view.GetVisibleRow(index)
                If row Is Nothing Then Continue For

                Dim value = row.GetValue(column.Key)
                If value Is Nothing Then Continue For

                ' A value that doesn't implement IConvertible, or whose type code can't be read,
                ' counts as String, so the column gets no aggregate.
                Dim convertible = TryCast(value, IConvertible)
                If convertible Is Nothing Then
                    Return TypeCode.String
                End If

                Try
                    Dim code = convertible.GetTypeCode()
                    Select Case code
                        Case TypeCode.Empty, TypeCode.DBNull
                            Continue For
                    End Select

                    Return code
                Catch ex As InvalidCastException
                    Return TypeCode.String
                End Try
            Next

            Return TypeCode.Empty
        End Function
#End Region


#Region "Description: Builds numeric summary text"
        ''' <summary>
        ''' Sums in Decimal and averages over converted values only. For example, values 10, 20 and
        ''' null give a total of 30 over 2 values and an average of 15. With the default N2 format
        ''' in an invariant-style culture this shows "Σ 30.00  Avg 15.00", and the null is reported
        ''' as a conversion failure.
        ''' </summary>
        Private Shared Function ResolveNumericSummaryText(ByVal view As DRAVOLIODataView, ByVal column As DRAVOLIODataGridColumn, ByVal visibleRowCount As Integer, ByVal culture As DRAVOLIODataViewCultureSnapshot) As String
            Dim total As Decimal = 0D
            Dim count = 0
            Dim parsed As Decimal

            For index = 0 To visibleRowCount - 1
                Dim row = view.GetVisibleRow(index)
                If row Is Nothing Then Continue For

                Dim value = row.GetValue(column.Key)
                If Not TryConvertDecimal(value, parsed, culture) Then
                    view.RecordSummaryNumericConversionFailure(value)
                Else
                    total += parsed
                    count += 1
                End If
            Next

            ' No convertible value at all gives empty text, so the column gets no cell.
            If count = 0 Then
                Return String.Empty
            End If

            ' Decimal division keeps the average free of binary floating-point rounding. Both the
            ' total and the average follow the column's format string.
            Dim average = Decimal.Divide(total, New Decimal(count))
            Dim totalText = FormatDecimal(total, column.FormatString, culture)
            Dim averageText = FormatDecimal(average, column.FormatString, culture)
            Return "Σ " & totalText & "  Avg " & averageText
        End Function
#End Region


#Region "Description: Builds boolean summary text"
        ''' <summary>
        ''' Counts parsed true and false values, while unparseable values are reported to the view
        ''' and appear in neither count. For example, three trues and one false show "✓ 3  ✕ 1".
        ''' </summary>
        Private Shared Function ResolveBooleanSummaryText(ByVal view As DRAVOLIODataView, ByVal column As DRAVOLIODataGridColumn, ByVal visibleRowCount As Integer, ByVal culture As DRAVOLIODataViewCultureSnapshot) As String
            Dim trueCount = 0
            Dim falseCount = 0
            Dim parsed As Boolean

            For index = 0 To visibleRowCount - 1
                Dim row = view.GetVisibleRow(index)
                If row Is Nothing Then Continue For

                Dim value = row.GetValue(column.Key)
                If Not TryConvertBoolean(value, parsed, culture) Then
                    view.RecordSummaryBooleanConversionFailure(value)
                ElseIf parsed Then
                    trueCount += 1
                Else
                    falseCount += 1
                End If
            Next

            If trueCount = 0 AndAlso falseCount = 0 Then
                Return String.Empty
            End If

            Return "✓ " & trueCount.ToString("N0", culture.FormatCulture) & "  ✕ " & falseCount.ToString("N0", culture.FormatCulture)
        End Function
#End Region


#Region "Description: Builds date summary text"
        Private Shared Function ResolveDateSummaryText(ByVal view As DRAVOLIODataView, ByVal column As DRAVOLIODataGridColumn, ByVal visibleRowCount As Integer, ByVal culture As DRAVOLIODataViewCultureSnapshot) As String
            ' Starting the minimum at MaxValue and the maximum at MinValue lets the first parsed
            ' date replace both.
            Dim minimum = DateTime.MaxValue
            Dim maximum = DateTime.MinValue
            Dim count = 0
            Dim parsed As DateTime

            For index = 0 To visibleRowCount - 1
                Dim row = view.GetVisibleRow(index)
                If row Is Nothing Then Continue For

                Dim value = row.GetValue(column.Key)
                If Not TryConvertDateTime(value, parsed, culture) Then
                    view.RecordSummaryDateConversionFailure(value)
                Else
                    If DateTime.Compare(parsed, minimum) < 0 Then minimum = parsed
                    If DateTime.Compare(parsed, maximum) > 0 Then maximum = parsed
                    count += 1
                End If
            Next

            If count = 0 Then
                Return String.Empty
            End If

            ' A single date is shown only when every parsed value is the same instant. Two times
            ' on the same day still produce a range, which under the default short-date format
            ' prints the same date on both sides.
            If DateTime.Compare(minimum, maximum) = 0 Then
                Return FormatDate(minimum, column.FormatString, culture)
            End If

            Return FormatDate(minimum, column.FormatString, culture) & " → " & FormatDate(maximum, column.FormatString, culture)
        End Function
#End Region


#Region "Description: Converts value to decimal"
        ''' <summary>
        ''' NaN and infinities are rejected before conversion. Other values go through
        ''' Convert.ToDecimal, where strings parse by the culture's number format and values too
        ''' large for Decimal fail through the OverflowException catch.
        ''' </summary>
        Private Shared Function TryConvertDecimal(ByVal value As Object, ByRef result As Decimal, ByVal culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            result = 0D
            If value Is Nothing Then Return False

            Try
                If TypeOf value Is Single Then
                    Dim singleValue = DirectCast(value, Single)
                    If Single.IsNaN(singleValue) OrElse Single.IsInfinity(singleValue) Then Return False
                ElseIf TypeOf value Is Double Then
                    Dim doubleValue = DirectCast(value, Double)
                    If Double.IsNaN(doubleValue) OrElse Double.IsInfinity(doubleValue) Then Return False
                End If

                result = Convert.ToDecimal(value, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Return True
            Catch ex As InvalidCastException
                Return False
            Catch ex As FormatException
                Return False
            Catch ex As OverflowException
                Return False
            End Try
        End Function
#End Region


#Region "Description: Converts value to boolean"
        ''' <summary>
        ''' Real Booleans are accepted directly. Anything else is converted to text, trimmed and
        ''' matched case-insensitively against true/yes/ja/1 and false/no/nein/0, so " YES " counts
        ''' as true and "2" fails.
        ''' </summary>
        Private Shared Function TryConvertBoolean(ByVal value As Object, ByRef result As Boolean, ByVal culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            result = False
            If value Is Nothing Then Return False

            If TypeOf value Is Boolean Then
                result = DirectCast(value, Boolean)
                Return True
            End If

            Dim text = Convert.ToString(value, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
            If String.IsNullOrWhiteSpace(text) Then Return False

            Select Case text.Trim().ToLowerInvariant()
                Case "true", "yes", "ja", "1"
                    result = True
                    Return True
                Case "false", "no", "nein", "0"
                    result = False
                    Return True
                Case Else
                    Return False
            End Select
        End Function
#End Region


#Region "Description: Converts value to date"
        ''' <summary>
        ''' DateTime values pass through unchanged. Other values are formatted to text and parsed
        ''' with DateTime.TryParse under the culture, and blank text fails.
        ''' </summary>
        Private Shared Function TryConvertDateTime(ByVal value As Object, ByRef result As DateTime, ByVal culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            result = DateTime.MinValue
            If value Is Nothing Then Return False

            If TypeOf value Is DateTime Then
                result = DirectCast(value, DateTime)
                Return True
            End If

            Dim text = Convert.ToString(value, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
            If String.IsNullOrWhiteSpace(text) Then Return False

            Return DateTime.TryParse(text, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture, System.Globalization.DateTimeStyles.None, result)
        End Function
#End Region


#Region "Description: Formats decimal value"
        ''' <summary>
        ''' Uses the column's format string when one is set. An invalid format string, or no format
        ''' at all, falls back to N2.
        ''' </summary>
        Private Shared Function FormatDecimal(ByVal value As Decimal, ByVal formatString As String, ByVal culture As DRAVOLIODataViewCultureSnapshot) As String
            Dim format = If(formatString, String.Empty).Trim()
            If format.Length > 0 Then
                Try
                    Return value.ToString(format, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Catch ex As FormatException
                    Return value.ToString("N2", If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                End Try
            End If

            Return value.ToString("N2", If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
        End Function
#End Region


#Region "Description: Formats date value"
        ''' <summary>
        ''' Uses the column's format string when one is set. An invalid format string, or no format
        ''' at all, falls back to the short date pattern "d".
        ''' </summary>
        Private Shared Function FormatDate(ByVal value As DateTime, ByVal formatString As String, ByVal culture As DRAVOLIODataViewCultureSnapshot) As String
            Dim format = If(formatString, String.Empty).Trim()
            If format.Length > 0 Then
                Try
                    Return value.ToString(format, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Catch ex As FormatException
                    Return value.ToString("d", If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                End Try
            End If

            Return value.ToString("d", If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
        End Function
#End Region


#Region "Description: Checks numeric type code"
        ''' <summary>
        ''' The TypeCode range SByte through Decimal covers the eight integer types plus Single,
        ''' Double and Decimal, and leaves out Char and Boolean.
        ''' </summary>
        Private Shared Function IsNumericTypeCode(ByVal typeCode As TypeCode) As Boolean
            Select Case typeCode
                Case System.TypeCode.SByte To System.TypeCode.Decimal
                    Return True
                Case Else
                    Return False
            End Select
        End Function
#End Region


    End Class

End Namespace
