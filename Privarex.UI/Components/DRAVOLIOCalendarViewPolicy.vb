' Supplies stateless calendar-view rules. They normalize titles and dates, clamp or enable dates
' against optional bounds, and build the six-week day grid, weekday headers and month title from
' the current culture. They also pick theme colors, falling back to fixed values when the theme
' context or its parts are missing. Most date helpers route through NormalizeDate and
' FirstOfMonth, so time of day never shifts comparisons or grid placement.
Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    Friend NotInheritable Class DRAVOLIOCalendarViewPolicy

        ''' <summary>
        ''' The private constructor blocks instances, since every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String) As String
            ' A null title becomes empty, and a blank one falls back to "Calendar". A title longer
            ' than 80 characters is cut to 80, trailing spaces are trimmed and an ellipsis is
            ' appended, so the result can reach 81 characters.
            Dim title As String = (If(value, String.Empty)).Trim()
            If title.Length = 0 Then
                title = "Calendar"
            End If

            If title.Length > 80 Then
                Return title.Substring(0, 80).TrimEnd() & "…"
            End If

            Return title
        End Function

        Friend Shared Function NormalizeDate(value As DateTime) As DateTime
            Return value.Date
        End Function

        Friend Shared Function FirstOfMonth(value As DateTime) As DateTime
            Dim normalized As DateTime = NormalizeDate(value)
            Return New DateTime(normalized.Year, normalized.Month, 1)
        End Function

        Friend Shared Function NormalizeNullableDate(value As Date?) As Date?
            If Not value.HasValue Then
                Return Nothing
            End If

            Return NormalizeDate(value.Value)
        End Function

        Friend Shared Function NormalizeDisplayMonth(value As DateTime) As DateTime
            Return FirstOfMonth(value)
        End Function

        Friend Shared Function AddMonthsSafe(value As DateTime, delta As Integer) As DateTime
            Try
                ' Starting from the first of the month avoids day-of-month clamping, so 31 January
                ' plus one month is 1 February rather than 28 or 29 February.
                Return FirstOfMonth(value).AddMonths(delta)
            Catch ex As ArgumentOutOfRangeException
                ' Boundary: out-of-range navigation keeps the date boundary valid.
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DRAVOLIOCalendarViewPolicy.AddMonthsSafe",
                    "AddMonthsSafe")
                ' Overflow direction follows the sign of delta: going back past year 1 yields
                ' 0001-01-01, and going forward past December 9999 yields 9999-12-01.
                If delta < 0 Then
                    Return New DateTime(1, 1, 1)
                End If

                Return New DateTime(9999, 12, 1)
            End Try
        End Function

        ''' <summary>
        ''' Only the value is normalized, not the bounds, and a min check that fires returns before
        ''' max is tested. For example, a minimum of 10 May 14:00 and a value of 10 May 09:00 give a
        ''' normalized 10 May 00:00, which is below the minimum, so the minimum is returned with its
        ''' 14:00.
        ''' </summary>
        Friend Shared Function ClampToRange(value As DateTime, minimumDate As Date?, maximumDate As Date?) As DateTime
            Dim normalized As DateTime = NormalizeDate(value)
            If minimumDate.HasValue AndAlso normalized < minimumDate.Value Then
                Return minimumDate.Value
            End If

            If maximumDate.HasValue AndAlso normalized > maximumDate.Value Then
                Return maximumDate.Value
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Uses the same comparisons as ClampToRange, so it returns True exactly when ClampToRange
        ''' would return the normalized input unchanged.
        ''' </summary>
        Friend Shared Function IsDateEnabled(value As DateTime, minimumDate As Date?, maximumDate As Date?) As Boolean
            Dim normalized As DateTime = NormalizeDate(value)
            If minimumDate.HasValue AndAlso normalized < minimumDate.Value Then
                Return False
            End If

            If maximumDate.HasValue AndAlso normalized > maximumDate.Value Then
                Return False
            End If

            Return True
        End Function

        Friend Shared Function ResolveFirstDayOfWeek() As DayOfWeek
            Dim culture As CultureInfo = CultureInfo.CurrentCulture
            ' Monday is used only when the culture or its DateTimeFormat is Nothing.
            If culture IsNot Nothing AndAlso culture.DateTimeFormat IsNot Nothing Then
                Return culture.DateTimeFormat.FirstDayOfWeek
            End If

            Return DayOfWeek.Monday
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Friend Shared Function BuildVisibleDates(displayMonth As DateTime, firstDayOfWeek As DayOfWeek) As DateTime()
            Dim firstVisibleMonthDate As DateTime = FirstOfMonth(displayMonth)
            Dim leadingDays As Integer =
                (CInt(firstVisibleMonthDate.DayOfWeek) - CInt(firstDayOfWeek) + 7) Mod 7
            Dim gridStartDate As DateTime = firstVisibleMonthDate.AddDays(-leadingDays)

            ' An upper bound of 41 gives 42 cells, or six weeks. That always covers a month,
            ' because at most 6 leading days plus 31 days is 37.
            Dim dates(41) As DateTime
            For i As Integer = 0 To dates.Length - 1
                dates(i) = gridStartDate.AddDays(i)
            Next

            Return dates
        End Function

        Friend Shared Function BuildWeekdayLabels(firstDayOfWeek As DayOfWeek) As String()
            Dim labels(6) As String
            Dim dayNames As String() = If(CultureInfo.CurrentCulture.DateTimeFormat?.AbbreviatedDayNames,
                                          DateTimeFormatInfo.InvariantInfo.AbbreviatedDayNames)

            For i As Integer = 0 To labels.Length - 1
                ' AbbreviatedDayNames is indexed from Sunday, so the index is rotated. With a
                ' Monday start, this reads indices 1 to 6 and then 0.
                Dim dayIndex As Integer = (CInt(firstDayOfWeek) + i) Mod 7
                Dim label As String = dayNames(dayIndex)
                If String.IsNullOrWhiteSpace(label) Then
                    ' A blank culture name falls back to the first two letters of the enum name,
                    ' such as "Tu" for Tuesday.
                    label = CType(dayIndex, DayOfWeek).ToString().Substring(0, 2)
                End If

                labels(i) = label
            Next

            Return labels
        End Function

        Friend Shared Function BuildMonthTitle(displayMonth As DateTime) As String
            ' Formats the month in the current culture, for example "March 2024" under en-US.
            Return FirstOfMonth(displayMonth).ToString("MMMM yyyy", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' The brand primary color wins, then the semantic Info color, then a fixed blue.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Alpha runs from 0 to 255: primary text uses 232, secondary 166 and disabled 82.
                ' Disabled text reuses the secondary color at the lowest alpha.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            End If

            Return Values.Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveSecondaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(166)
            End If

            Return Values.Color.Text.Secondary.WithAlpha(166)
        End Function

        Friend Shared Function ResolveDisabledTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(82)
            End If

            Return Values.Color.Text.Secondary.WithAlpha(82)
        End Function

        ''' <summary>
        ''' These constants feed DRAVOLIOCalendarViewReadinessManifest.CreateDefault; returning False
        ''' changes the reported status.
        ''' </summary>
        Friend Shared Function HasNoAgendaStorePath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Like HasNoAgendaStorePath, this and the flags below return a constant True that depends
        ''' on no input or state.
        ''' </summary>
        Friend Shared Function HasNoSchedulerEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoExternalCalendarProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
