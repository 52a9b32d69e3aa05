' Orders source-row indexes by the value of one column, for sorting routines that take an
' IComparer(Of Integer), such as List(Of Integer).Sort. Each comparison resolves both indexes to
' rows and reads the column's value from each. It then picks a numeric, date, Boolean or text
' comparison from the column's declared type or from the values' runtime types. Conversion
' failures can be reported to an optional diagnostics object, and all parsing and text ordering
' use one culture snapshot fixed when the comparer is built. Ties are broken by source index, so
' no two distinct indexes compare equal.
Namespace Components

    Friend NotInheritable Class DRAVOLIODataViewVisibleRowIndexComparer
        Implements IComparer(Of Integer)

        ''' <summary>
        ''' Compare receives indexes into this list, which is held by reference, so changing the
        ''' list during a sort changes the comparison results.
        ''' </summary>
        Private ReadOnly _rows As IReadOnlyList(Of DRAVOLIODataGridRow)
        Private ReadOnly _sortColumn As DRAVOLIODataGridColumn
        Private ReadOnly _direction As DRAVOLIODataGridSortDirection
        ''' <summary>
        ''' Optional; when it is Nothing, conversion failures are not recorded.
        ''' </summary>
        Private ReadOnly _diagnostics As DRAVOLIODataViewConversionDiagnostics
        Private ReadOnly _culture As DRAVOLIODataViewCultureSnapshot

        ''' <summary>
        ''' Captures the thread culture at construction, so a sort run with this comparer keeps that
        ''' culture throughout.
        ''' </summary>
        Friend Sub New(
            ByVal rows As IReadOnlyList(Of DRAVOLIODataGridRow),
            ByVal sortColumn As DRAVOLIODataGridColumn,
            ByVal direction As DRAVOLIODataGridSortDirection)

            Me.New(
                rows,
                sortColumn,
                direction,
                Nothing,
                DRAVOLIODataViewCultureSnapshot.CaptureCurrent())

        End Sub

        Friend Sub New(
            ByVal rows As IReadOnlyList(Of DRAVOLIODataGridRow),
            ByVal sortColumn As DRAVOLIODataGridColumn,
            ByVal direction As DRAVOLIODataGridSortDirection,
            ByVal diagnostics As DRAVOLIODataViewConversionDiagnostics)

            Me.New(
                rows,
                sortColumn,
                direction,
                diagnostics,
                DRAVOLIODataViewCultureSnapshot.CaptureCurrent())

        End Sub

        ''' <summary>
        ''' Passing Nothing for culture gives the invariant snapshot, not the current culture that
        ''' the shorter overloads capture.
        ''' </summary>
        Friend Sub New(
            ByVal rows As IReadOnlyList(Of DRAVOLIODataGridRow),
            ByVal sortColumn As DRAVOLIODataGridColumn,
            ByVal direction As DRAVOLIODataGridSortDirection,
            ByVal diagnostics As DRAVOLIODataViewConversionDiagnostics,
            ByVal culture As DRAVOLIODataViewCultureSnapshot)

            _rows = rows
            _sortColumn = sortColumn
            _direction = direction
            _diagnostics = diagnostics
            _culture = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)

        End Sub

        Private Function CompareVisibleIndex(
            ByVal leftSourceIndex As Integer,
            ByVal rightSourceIndex As Integer) As Integer Implements IComparer(Of Integer).Compare

            Dim left_row As DRAVOLIODataGridRow = ResolveRow(leftSourceIndex)
            Dim right_row As DRAVOLIODataGridRow = ResolveRow(rightSourceIndex)
            Dim compare_result As Integer =
                CompareRowsByColumn(
                    left_row,
                    right_row,
                    _sortColumn,
                    _diagnostics,
                    _culture)

            ' Only the column result is reversed, so in descending order nulls move from the front
            ' to the end and unconvertible values move from the end to the front.
            If compare_result <> 0 AndAlso
               _direction = DRAVOLIODataGridSortDirection.Descending Then
                compare_result = -compare_result
            End If

            ' Preserves source order for equal keys.
            If compare_result = 0 Then
                ' The tie-break runs after the reversal and is always ascending: equal keys at
                ' indexes 3 and 7 give -1 in both directions.
                compare_result = leftSourceIndex.CompareTo(rightSourceIndex)
            End If

            Return compare_result

        End Function

        Private Function ResolveRow(
            ByVal sourceIndex As Integer) As DRAVOLIODataGridRow

            If _rows Is Nothing Then Return Nothing
            ' An out-of-range index yields no row, which then compares like a row whose value is
            ' Nothing.
            If sourceIndex < 0 OrElse sourceIndex >= _rows.Count Then Return Nothing

            Return _rows(sourceIndex)

        End Function

        Private Shared Function CompareRowsByColumn(
            ByVal leftRow As DRAVOLIODataGridRow,
            ByVal rightRow As DRAVOLIODataGridRow,
            ByVal column As DRAVOLIODataGridColumn,
            ByVal diagnostics As DRAVOLIODataViewConversionDiagnostics,
            ByVal culture As DRAVOLIODataViewCultureSnapshot) As Integer

            ' Without a sort column, every pair ties here and ordering falls entirely to the index
            ' tie-break.
            If column Is Nothing Then Return 0

            Dim left_value As Object = If(leftRow Is Nothing, Nothing, leftRow.GetValue(column.Key))
            Dim right_value As Object = If(rightRow Is Nothing, Nothing, rightRow.GetValue(column.Key))

            ' In ascending order, Nothing sorts before any non-null value, and two Nothing values
            ' tie.
            If left_value Is Nothing AndAlso right_value Is Nothing Then Return 0
            If left_value Is Nothing Then Return -1
            If right_value Is Nothing Then Return 1

            ' Type codes outside the three cases below, such as String or Char, go straight to the
            ' text comparison.
            Dim type_code As TypeCode =
                ResolveColumnTypeCode(column, left_value, right_value)
            Dim active_culture As DRAVOLIODataViewCultureSnapshot =
                If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)

            Select Case type_code
                Case TypeCode.Boolean
                    Dim left_boolean As Boolean
                    Dim right_boolean As Boolean
                    Dim left_succeeded As Boolean =
                        TryConvertBoolean(left_value, left_boolean, active_culture)
                    Dim right_succeeded As Boolean =
                        TryConvertBoolean(right_value, right_boolean, active_culture)

                    If left_succeeded AndAlso
                       right_succeeded Then
                        ' False sorts before True.
                        Return left_boolean.CompareTo(right_boolean)
                    End If
                    ' After recording, a value that converts sorts before one that does not; when
                    ' both fail, control falls through to the text comparison below. The
                    ' sort compares one row many times, so a single bad value can be recorded many
                    ' times.
                    RecordSortBooleanFailures(
                        diagnostics,
                        left_value,
                        left_succeeded,
                        right_value,
                        right_succeeded)
                    If left_succeeded <> right_succeeded Then Return If(left_succeeded, -1, 1)

                Case TypeCode.DateTime
                    Dim left_date As DateTime
                    Dim right_date As DateTime
                    Dim left_succeeded As Boolean =
                        TryConvertDateTime(left_value, left_date, active_culture)
                    Dim right_succeeded As Boolean =
                        TryConvertDateTime(right_value, right_date, active_culture)

                    If left_succeeded AndAlso
                       right_succeeded Then
                        ' Both sides were parsed with the snapshot's format culture, so the same
                        ' date text can order differently under different cultures.
                        Return DateTime.Compare(left_date, right_date)
                    End If
                    RecordSortDateFailures(
                        diagnostics,
                        left_value,
                        left_succeeded,
                        right_value,
                        right_succeeded)
                    If left_succeeded <> right_succeeded Then Return If(left_succeeded, -1, 1)

                Case TypeCode.SByte,
                     TypeCode.Byte,
                     TypeCode.Int16,
                     TypeCode.UInt16,
                     TypeCode.Int32,
                     TypeCode.UInt32,
                     TypeCode.Int64,
                     TypeCode.UInt64,
                     TypeCode.Single,
                     TypeCode.Double,
                     TypeCode.Decimal
                    Dim left_decimal As Decimal
                    Dim right_decimal As Decimal
                    Dim left_succeeded As Boolean =
                        TryConvertDecimal(left_value, left_decimal, active_culture)
                    Dim right_succeeded As Boolean =
                        TryConvertDecimal(right_value, right_decimal, active_culture)

                    If left_succeeded AndAlso
                       right_succeeded Then
                        ' Mixed numeric types meet as Decimal: Int32 10 against Double 9.5
                        ' compares 10 with 9.5 and returns 1; in an Int32 column, the strings "10"
                        ' and "9" compare as 10 and 9, where text order would put "10" first.
                        Return left_decimal.CompareTo(right_decimal)
                    End If
                    RecordSortNumericFailures(
                        diagnostics,
                        left_value,
                        left_succeeded,
                        right_value,
                        right_succeeded)
                    If left_succeeded <> right_succeeded Then Return If(left_succeeded, -1, 1)
            End Select

            ' Falls back to normalized text for mixed types and legacy values.
            Dim left_text As String =
                If(leftRow Is Nothing, String.Empty, leftRow.GetText(column, active_culture))
            Dim right_text As String =
                If(rightRow Is Nothing, String.Empty, rightRow.GetText(column, active_culture))

            ' The text comes from the row's GetText for the column under the same culture, not
            ' from the raw value, and is compared ignoring case.
            Return active_culture.CompareText(left_text, right_text)

        End Function

        ''' <summary>
        ''' The declared column type wins unless it is Empty. Otherwise the result is the shared
        ''' runtime type, Decimal for two numeric types, or else the left type. For Int32 5 against
        ''' String "abc", the result is Int32; "abc" then fails numeric conversion and sorts
        ''' after the number.
        ''' </summary>
        Private Shared Function ResolveColumnTypeCode(
            ByVal column As DRAVOLIODataGridColumn,
            ByVal leftValue As Object,
            ByVal rightValue As Object) As TypeCode

            If column IsNot Nothing AndAlso column.ValueTypeCode <> TypeCode.Empty Then
                Return column.ValueTypeCode
            End If

            Dim left_type_code As TypeCode =
                If(leftValue Is Nothing, TypeCode.Empty, System.Type.GetTypeCode(leftValue.GetType()))
            Dim right_type_code As TypeCode =
                If(rightValue Is Nothing, TypeCode.Empty, System.Type.GetTypeCode(rightValue.GetType()))

            If left_type_code <> TypeCode.Empty AndAlso
               left_type_code = right_type_code Then
                Return left_type_code
            End If
            ' Int32 against Double, for example, resolves to Decimal, so both values take the
            ' numeric branch.
            If IsNumericTypeCode(left_type_code) AndAlso
               IsNumericTypeCode(right_type_code) Then
                Return TypeCode.Decimal
            End If

            ' With the arguments reversed, String "abc" against Int32 5 resolves to String, and
            ' the pair is compared as text.
            If left_type_code <> TypeCode.Empty Then Return left_type_code
            Return right_type_code

        End Function

        ''' <summary>
        ''' Uses the same eleven codes as the numeric case in CompareRowsByColumn; Char and Boolean
        ''' do not count as numeric here.
        ''' </summary>
        Private Shared Function IsNumericTypeCode(
            ByVal typeCode As TypeCode) As Boolean

            Select Case typeCode
                Case TypeCode.SByte,
                     TypeCode.Byte,
                     TypeCode.Int16,
                     TypeCode.UInt16,
                     TypeCode.Int32,
                     TypeCode.UInt32,
                     TypeCode.Int64,
                     TypeCode.UInt64,
                     TypeCode.Single,
                     TypeCode.Double,
                     TypeCode.Decimal
                    Return True
                Case Else
                    Return False
            End Select

        End Function

        Private Shared Function TryConvertDecimal(
            ByVal value As Object,
            ByRef result As Decimal,
            ByVal culture As DRAVOLIODataViewCultureSnapshot) As Boolean

            ' NaN and infinities have no Decimal value, so they fail here and sort after converted
            ' values, as text among themselves.
            Try
                If TypeOf value Is Single Then
                    Dim single_value As Single = DirectCast(value, Single)
                    If Single.IsNaN(single_value) OrElse Single.IsInfinity(single_value) Then
                        result = 0D
                        Return False
                    End If
                ElseIf TypeOf value Is Double Then
                    Dim double_value As Double = DirectCast(value, Double)
                    If Double.IsNaN(double_value) OrElse Double.IsInfinity(double_value) Then
                        result = 0D
                        Return False
                    End If
                End If

                ' A Nothing snapshot falls back to the invariant culture; a Double of 1e30 is
                ' beyond the Decimal range and fails through OverflowException.
                result = System.Convert.ToDecimal(
            value,
            If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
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

        Private Shared Function TryConvertDateTime(
            ByVal value As Object,
            ByRef result As DateTime,
            ByVal culture As DRAVOLIODataViewCultureSnapshot) As Boolean

            Try
                ' Unlike the numeric helper, this one catches only cast and format failures, so
                ' any other exception from the conversion reaches the sort.
                result = System.Convert.ToDateTime(
            value,
            If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Return True
            Catch ex As System.InvalidCastException
                result = DateTime.MinValue
                Return False
            Catch ex As System.FormatException
                result = DateTime.MinValue
                Return False
            End Try

        End Function

        Private Shared Function TryConvertBoolean(
            ByVal value As Object,
            ByRef result As Boolean,
            ByVal culture As DRAVOLIODataViewCultureSnapshot) As Boolean

            Try
                ' Numbers convert as nonzero = True, and strings must read True or False in any
                ' casing; anything else counts as a failure.
                result = System.Convert.ToBoolean(
            value,
            If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatCulture)
                Return True
            Catch ex As System.InvalidCastException
                result = False
                Return False
            Catch ex As System.FormatException
                result = False
                Return False
            End Try

        End Function

        Private Shared Sub RecordSortNumericFailures(
            ByVal diagnostics As DRAVOLIODataViewConversionDiagnostics,
            ByVal leftValue As Object,
            ByVal leftSucceeded As Boolean,
            ByVal rightValue As Object,
            ByVal rightSucceeded As Boolean)

            If diagnostics Is Nothing Then Return
            ' Each failing side is recorded on its own, so a pair where both sides fail produces
            ' two records.
            If Not leftSucceeded Then
                diagnostics.RecordSortNumericFailure(leftValue)
            End If
            If Not rightSucceeded Then
                diagnostics.RecordSortNumericFailure(rightValue)
            End If

        End Sub

        Private Shared Sub RecordSortDateFailures(
            ByVal diagnostics As DRAVOLIODataViewConversionDiagnostics,
            ByVal leftValue As Object,
            ByVal leftSucceeded As Boolean,
            ByVal rightValue As Object,
            ByVal rightSucceeded As Boolean)

            If diagnostics Is Nothing Then Return
            If Not leftSucceeded Then
                diagnostics.RecordSortDateFailure(leftValue)
            End If
            If Not rightSucceeded Then
                diagnostics.RecordSortDateFailure(rightValue)
            End If

        End Sub

        ''' <summary>
        ''' Called by the Boolean branch before it chooses between putting the converted value first
        ''' and falling back to text.
        ''' </summary>
        Private Shared Sub RecordSortBooleanFailures(
            ByVal diagnostics As DRAVOLIODataViewConversionDiagnostics,
            ByVal leftValue As Object,
            ByVal leftSucceeded As Boolean,
            ByVal rightValue As Object,
            ByVal rightSucceeded As Boolean)

            If diagnostics Is Nothing Then Return
            If Not leftSucceeded Then
                diagnostics.RecordSortBooleanFailure(leftValue)
            End If
            If Not rightSucceeded Then
                diagnostics.RecordSortBooleanFailure(rightValue)
            End If

        End Sub

    End Class

End Namespace
