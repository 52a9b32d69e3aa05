' Decides whether one grid row passes a parsed filter plan. Every token in the plan must match. A
' column-scoped token is tested against its one resolved column, and an unscoped token passes if
' any visible column matches. Comparisons take their strategy from the column's declared type code
' or else the cell value's runtime type. Booleans, dates and numbers are converted with the
' culture snapshot and compared as typed values, and conversion failures are reported to an
' optional diagnostics sink. Anything else tries number, date and boolean conversion in turn, then
' falls back to a culture-aware text comparison.
Namespace Components

    Friend NotInheritable Class DRAVOLIODataViewFilterEvaluator

        ''' <summary>
        ''' Private; the class only exposes shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a fresh evaluation context from the columns and captures the current culture on
        ''' every call; when filtering many rows, building the context once and passing it to
        ''' another overload avoids repeating that work per row.
        ''' </summary>
        Friend Shared Function Matches(row As DRAVOLIODataGridRow,
                                       columns As IEnumerable(Of DRAVOLIODataGridColumn),
                                       plan As DRAVOLIODataViewFilterPlan) As Boolean
            Return Matches(row,
                           DRAVOLIODataViewFilterEvaluationContext.Create(columns),
                           plan,
                           Nothing,
                           DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
        End Function

        ''' <summary>
        ''' Same as the full overload with no diagnostics sink and the culture captured at call
        ''' time.
        ''' </summary>
        Friend Shared Function Matches(row As DRAVOLIODataGridRow,
                                       context As DRAVOLIODataViewFilterEvaluationContext,
                                       plan As DRAVOLIODataViewFilterPlan) As Boolean
            Return Matches(row,
                           context,
                           plan,
                           Nothing,
                           DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
        End Function

        ''' <summary>
        ''' Records conversion failures into diagnostics but still captures the current culture on
        ''' each call.
        ''' </summary>
        Friend Shared Function Matches(row As DRAVOLIODataGridRow,
                                       context As DRAVOLIODataViewFilterEvaluationContext,
                                       plan As DRAVOLIODataViewFilterPlan,
                                       diagnostics As DRAVOLIODataViewConversionDiagnostics) As Boolean
            Return Matches(row,
                           context,
                           plan,
                           diagnostics,
                           DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
        End Function

        ''' <summary>
        ''' Every other overload ends here. The order of checks matters: a null row never matches,
        ''' an absent or inactive plan matches everything, and only then does an empty context
        ''' reject the row, so an inactive filter keeps rows even when no column is visible.
        ''' </summary>
        Friend Shared Function Matches(row As DRAVOLIODataGridRow,
                                       context As DRAVOLIODataViewFilterEvaluationContext,
                                       plan As DRAVOLIODataViewFilterPlan,
                                       diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                       culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            If row Is Nothing Then
                Return False
            End If

            If plan Is Nothing OrElse Not plan.IsActive Then
                Return True
            End If

            If context Is Nothing OrElse context.IsEmpty Then
                Return False
            End If

            ' A null culture falls back to the invariant snapshot, so the helpers below receive a
            ' non-null culture from this path.
            Dim snapshot As DRAVOLIODataViewCultureSnapshot = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
            ' Tokens are combined with AND: the first failing token rejects the row and later
            ' tokens are not evaluated. For "name:smith age>30", both tokens must match. Null
            ' tokens are ignored, so a plan holding only null tokens matches every row.
            For Each token As DRAVOLIODataViewFilterToken In plan.Tokens
                If token Is Nothing Then
                    Continue For
                End If

                If Not MatchesToken(row, context, token, diagnostics, snapshot) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' A scoped token whose key is unknown or hidden fails outright instead of falling back to
        ''' a search across all columns.
        ''' </summary>
        Private Shared Function MatchesToken(row As DRAVOLIODataGridRow,
                                             context As DRAVOLIODataViewFilterEvaluationContext,
                                             token As DRAVOLIODataViewFilterToken,
                                             diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                             culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            If token.IsColumnScoped Then
                Dim targetColumn As DRAVOLIODataGridColumn = context.ResolveColumn(token.ColumnKey)
                If targetColumn Is Nothing Then
                    Return False
                End If

                Return MatchesColumn(row, targetColumn, token, diagnostics, culture)
            End If

            ' An unscoped token succeeds at the first visible column that matches, in column
            ' order; for the filter "smith", a row matches if any visible cell passes the test.
            For Each column As DRAVOLIODataGridColumn In context.VisibleColumns
                If MatchesColumn(row, column, token, diagnostics, culture) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function MatchesColumn(row As DRAVOLIODataGridRow,
                                              column As DRAVOLIODataGridColumn,
                                              token As DRAVOLIODataViewFilterToken,
                                              diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                              culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            ' A null or hidden column never matches, whichever path supplied it.
            If column Is Nothing OrElse Not column.IsVisible Then
                Return False
            End If

            ' Both the raw value and its display text are read: Contains looks only at the text,
            ' while the comparison operators convert the raw value and use the text only when no
            ' typed conversion applies.
            Dim cellValue As Object = row.GetValue(column.Key)
            Dim snapshot As DRAVOLIODataViewCultureSnapshot = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
            Dim cellText As String = row.GetText(column, snapshot)
            Dim filterValue As String = token.ValueText

            ' Contains is a text search through the culture snapshot. The other six operators
            ' reduce to one signed comparison result tested against zero; GreaterThanOrEqual, for
            ' example, accepts 0 or any positive result. When a typed conversion fails, every
            ' comparison operator returns False, including NotEquals.
            Select Case token.OperatorKind
                Case DRAVOLIODataViewFilterOperator.Contains
                    Return snapshot.ContainsText(cellText, filterValue)

                Case DRAVOLIODataViewFilterOperator.Equals
                    Dim result As Integer
                    Return TryCompareCellValue(cellValue, cellText, filterValue, column, result, diagnostics, snapshot) AndAlso result = 0

                Case DRAVOLIODataViewFilterOperator.NotEquals
                    Dim result As Integer
                    Return TryCompareCellValue(cellValue, cellText, filterValue, column, result, diagnostics, snapshot) AndAlso result <> 0

                Case DRAVOLIODataViewFilterOperator.GreaterThan
                    Dim result As Integer
                    Return TryCompareCellValue(cellValue, cellText, filterValue, column, result, diagnostics, snapshot) AndAlso result > 0

                Case DRAVOLIODataViewFilterOperator.GreaterThanOrEqual
                    Dim result As Integer
                    Return TryCompareCellValue(cellValue, cellText, filterValue, column, result, diagnostics, snapshot) AndAlso result >= 0

                Case DRAVOLIODataViewFilterOperator.LessThan
                    Dim result As Integer
                    Return TryCompareCellValue(cellValue, cellText, filterValue, column, result, diagnostics, snapshot) AndAlso result < 0

                Case DRAVOLIODataViewFilterOperator.LessThanOrEqual
                    Dim result As Integer
                    Return TryCompareCellValue(cellValue, cellText, filterValue, column, result, diagnostics, snapshot) AndAlso result <= 0
            End Select

            ' Operator values outside the seven cases above never match.
            Return False
        End Function

        ''' <summary>
        ''' Puts a negative, zero or positive comparison of cell against filter text into result.
        ''' For Boolean, DateTime and numeric type codes it returns False if either side fails to
        ''' convert, after reporting each failing side to diagnostics. The Case Else path always
        ''' returns True because it ends in a text comparison.
        ''' </summary>
        Private Shared Function TryCompareCellValue(value As Object,
                                                    cellText As String,
                                                    filterText As String,
                                                    column As DRAVOLIODataGridColumn,
                                                    ByRef result As Integer,
                                                    diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                                    culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            ' A declared column type takes precedence over the runtime type of the value.
            Dim typeCode As System.TypeCode = ResolveTypeCode(value, column)

            Select Case typeCode
                Case System.TypeCode.Boolean
                    Dim left As Boolean
                    Dim right As Boolean
                    ' Converts the raw cell value rather than cellText, while the right-hand side
                    ' is always the filter string.
                    Dim leftSucceeded As Boolean = TryParseBoolean(value, left, culture)
                    Dim rightSucceeded As Boolean = TryParseBoolean(filterText, right, culture)
                    If leftSucceeded AndAlso rightSucceeded Then
                        ' CompareTo orders False before True, so the filter "flag>false" is parsed
                        ' as GreaterThan with value "false" and matches only cells that hold True.
                        result = left.CompareTo(right)
                        Return True
                    End If
                    RecordFilterBooleanFailures(diagnostics, value, leftSucceeded, filterText, rightSucceeded)
                    result = 0
                    Return False

                Case System.TypeCode.DateTime
                    Dim left As Date
                    Dim right As Date
                    Dim leftSucceeded As Boolean = TryParseDateTime(value, left, culture)
                    Dim rightSucceeded As Boolean = TryParseDateTime(filterText, right, culture)
                    If leftSucceeded AndAlso rightSucceeded Then
                        ' DateTime.Compare orders by ticks alone and ignores the Kind of either
                        ' date.
                        result = System.DateTime.Compare(left, right)
                        Return True
                    End If
                    RecordFilterDateFailures(diagnostics, value, leftSucceeded, filterText, rightSucceeded)
                    result = 0
                    Return False

                ' Integer and floating-point type codes are all compared as Decimal; an Int32 cell
                ' holding 42 against the filter text "41.5" compares 42 with 41.5 and gives result
                ' 1.
                Case System.TypeCode.SByte,
                     System.TypeCode.Byte,
                     System.TypeCode.Int16,
                     System.TypeCode.UInt16,
                     System.TypeCode.Int32,
                     System.TypeCode.UInt32,
                     System.TypeCode.Int64,
                     System.TypeCode.UInt64,
                     System.TypeCode.Single,
                     System.TypeCode.Double,
                     System.TypeCode.Decimal
                    Dim left As Decimal
                    Dim right As Decimal
                    Dim leftSucceeded As Boolean = TryParseDecimal(value, left, culture)
                    Dim rightSucceeded As Boolean = TryParseDecimal(filterText, right, culture)
                    If leftSucceeded AndAlso rightSucceeded Then
                        result = left.CompareTo(right)
                        Return True
                    End If
                    ' Each failing side is recorded on its own, so a row where both cell and
                    ' filter fail to convert produces two entries.
                    RecordFilterNumericFailures(diagnostics, value, leftSucceeded, filterText, rightSucceeded)
                    result = 0
                    Return False

                Case Else
                    ' Strings, null values and any other type end up here: the raw value and
                    ' filter text are tried as numbers, then dates, then booleans.
                    If TryCompareUntypedValue(value, filterText, result, culture) Then
                        Return True
                    End If
                    ' No typed reading fits both sides, so the display text is compared through
                    ' the culture snapshot; this path never reports failure and never records
                    ' diagnostics.
                    result = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).CompareText(cellText, filterText)
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Takes the first conversion that succeeds on both sides, so a string cell "10" against
        ''' the filter "9" compares as numbers (10 &gt; 9) instead of through text comparison. A
        ''' value of Nothing fails every conversion, which leaves the caller to compare text.
        ''' Failures here are not reported to diagnostics.
        ''' </summary>
        Private Shared Function TryCompareUntypedValue(value As Object,
                                                       filterText As String,
                                                       ByRef result As Integer,
                                                       culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            Dim number As Decimal
            Dim filterNumber As Decimal
            If TryParseDecimal(value, number, culture) AndAlso TryParseDecimal(filterText, filterNumber, culture) Then
                result = number.CompareTo(filterNumber)
                Return True
            End If

            Dim dateValue As Date
            Dim filterDate As Date
            If TryParseDateTime(value, dateValue, culture) AndAlso TryParseDateTime(filterText, filterDate, culture) Then
                result = System.DateTime.Compare(dateValue, filterDate)
                Return True
            End If

            Dim boolValue As Boolean
            Dim filterBool As Boolean
            If TryParseBoolean(value, boolValue, culture) AndAlso TryParseBoolean(filterText, filterBool, culture) Then
                result = boolValue.CompareTo(filterBool)
                Return True
            End If

            result = 0
            Return False
        End Function

        ''' <summary>
        ''' The order of resolution is: a column ValueTypeCode other than Empty, then String for a
        ''' null value, then the value's runtime type code. Empty and Object fold into String so
        ''' they reach the untyped path. A column with no declared type holding an Integer yields
        ''' Int32 and takes the numeric branch.
        ''' </summary>
        Private Shared Function ResolveTypeCode(value As Object, column As DRAVOLIODataGridColumn) As System.TypeCode
            If column IsNot Nothing AndAlso column.ValueTypeCode <> System.TypeCode.Empty Then
                Return column.ValueTypeCode
            End If

            If value Is Nothing Then
                Return System.TypeCode.String
            End If

            Dim typeCode As System.TypeCode = System.Type.GetTypeCode(value.GetType())
            Return If(typeCode = System.TypeCode.Empty OrElse typeCode = System.TypeCode.Object,
                      System.TypeCode.String,
                      typeCode)
        End Function

        ''' <summary>
        ''' Converts with the snapshot's FormatCulture, so decimal and group separators follow that
        ''' culture. Only invalid-cast, format and overflow exceptions become False, and result is 0
        ''' on every failure, including values outside the Decimal range.
        ''' </summary>
        Private Shared Function TryParseDecimal(value As Object,
                                                ByRef result As Decimal,
                                                culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            If value Is Nothing Then
                result = 0D
                Return False
            End If

            Try
                ' NaN and infinity have no Decimal form, so they are refused before conversion
                ' instead of going through an exception.
                If TypeOf value Is Single Then
                    Dim data As Single = DirectCast(value, Single)
                    If Single.IsNaN(data) OrElse Single.IsInfinity(data) Then
                        result = 0D
                        Return False
                    End If
                ElseIf TypeOf value Is Double Then
                    Dim data As Double = DirectCast(value, Double)
                    If Double.IsNaN(data) OrElse Double.IsInfinity(data) Then
                        result = 0D
                        Return False
                    End If
                End If

                result = System.Convert.ToDecimal(value, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Return True
            Catch ex As System.InvalidCastException
                result = 0D
                Return False
            Catch ex As System.FormatException
                result = 0D
                Return False
            Catch ex As System.OverflowException
                result = 0D
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Converts with FormatCulture; on an invalid cast or unparseable string, result is
        ''' Date.MinValue and the function returns False. Numeric values cannot become dates through
        ''' Convert.ToDateTime, so they take the invalid-cast branch.
        ''' </summary>
        Private Shared Function TryParseDateTime(value As Object,
                                                 ByRef result As Date,
                                                 culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            If value Is Nothing Then
                result = Date.MinValue
                Return False
            End If

            Try
                result = System.Convert.ToDateTime(value, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Return True
            Catch ex As System.InvalidCastException
                result = Date.MinValue
                Return False
            Catch ex As System.FormatException
                result = Date.MinValue
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Strings convert only when they read True or False, ignoring case; numeric values convert
        ''' with zero as False and any other value as True.
        ''' </summary>
        Private Shared Function TryParseBoolean(value As Object,
                                                ByRef result As Boolean,
                                                culture As DRAVOLIODataViewCultureSnapshot) As Boolean
            If value Is Nothing Then
                result = False
                Return False
            End If

            Try
                result = System.Convert.ToBoolean(value, If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Return True
            Catch ex As System.InvalidCastException
                result = False
                Return False
            Catch ex As System.FormatException
                result = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Does nothing without a diagnostics sink. Otherwise each failing side is recorded with
        ''' its original value: the cell value on the left and the filter text on the right.
        ''' </summary>
        Private Shared Sub RecordFilterNumericFailures(diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                                       leftValue As Object,
                                                       leftSucceeded As Boolean,
                                                       rightValue As Object,
                                                       rightSucceeded As Boolean)
            If diagnostics Is Nothing Then
                Return
            End If

            If Not leftSucceeded Then
                diagnostics.RecordFilterNumericFailure(leftValue)
            End If

            If Not rightSucceeded Then
                diagnostics.RecordFilterNumericFailure(rightValue)
            End If
        End Sub

        ''' <summary>
        ''' Follows the same rules as the numeric recorder, for date conversions.
        ''' </summary>
        Private Shared Sub RecordFilterDateFailures(diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                                    leftValue As Object,
                                                    leftSucceeded As Boolean,
                                                    rightValue As Object,
                                                    rightSucceeded As Boolean)
            If diagnostics Is Nothing Then
                Return
            End If

            If Not leftSucceeded Then
                diagnostics.RecordFilterDateFailure(leftValue)
            End If

            If Not rightSucceeded Then
                diagnostics.RecordFilterDateFailure(rightValue)
            End If
        End Sub

        ''' <summary>
        ''' Follows the same rules as the numeric recorder, for boolean conversions.
        ''' </summary>
        Private Shared Sub RecordFilterBooleanFailures(diagnostics As DRAVOLIODataViewConversionDiagnostics,
                                                       leftValue As Object,
                                                       leftSucceeded As Boolean,
                                                       rightValue As Object,
                                                       rightSucceeded As Boolean)
            If diagnostics Is Nothing Then
                Return
            End If

            If Not leftSucceeded Then
                diagnostics.RecordFilterBooleanFailure(leftValue)
            End If

            If Not rightSucceeded Then
                diagnostics.RecordFilterBooleanFailure(rightValue)
            End If
        End Sub

    End Class

End Namespace
