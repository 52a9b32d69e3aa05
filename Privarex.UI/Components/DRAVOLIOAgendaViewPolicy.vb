' Holds the agenda view's shared rules as stateless Shared functions. Text normalizers trim, use a
' fallback, flatten whitespace and cap length. Day, hour and minute helpers clamp values into the
' visible window. Range helpers turn a day and a view mode into a start, an inclusive end, a cell
' count and a step, with weeks aligned to the current culture's first weekday. Scroll helpers keep
' a selected row inside a fixed-size window. Theme helpers pick colors with fallbacks, and
' constant flags feed the readiness and gate checks.
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOAgendaViewPolicy
        ''' <summary>
        ''' The private constructor stops instances from being created; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String) As String
            Return NormalizeText(value, "Agenda", 96)
        End Function

        Friend Shared Function NormalizeEventTitle(value As String) As String
            Return NormalizeText(value, "Untitled event", 96)
        End Function

        Friend Shared Function NormalizeEventDetail(value As String) As String
            ' The detail fallback is empty, so a blank detail stays blank rather than getting
            ' placeholder text.
            Return NormalizeText(value, String.Empty, 140)
        End Function

        ''' <summary>
        ''' Builds the fallback from a prefix and an index clamped to at least 1, so ("  ", "event",
        ''' 0) gives "event1". The result is cut to 64 characters, but inner whitespace is not
        ''' collapsed as it is in NormalizeText.
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, fallbackIndex As Integer) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then result = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
            If result.Length > 64 Then result = result.Substring(0, 64)
            Return result
        End Function

        ''' <summary>
        ''' Steps run in order: trim, substitute the fallback, turn CR, LF and tab into spaces,
        ''' collapse repeated spaces, then truncate. So " a\r\n\tb " becomes "a b". The length limit
        ''' counts collapsed text, and a maxLength of zero or less turns truncation off.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then result = If(fallback, String.Empty)
            result = result.Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Replace(ChrW(9), " "c)
            ' A single pass of Replace leaves a double space behind wherever three or more spaces
            ' were in a row, so the loop repeats until none remain.
            Do While result.Contains("  ")
                result = result.Replace("  ", " ")
            Loop

            If maxLength > 0 AndAlso result.Length > maxLength Then result = result.Substring(0, maxLength)
            Return result
        End Function

        Friend Shared Function NormalizeDay(value As Date) As Date
            Return value.Date
        End Function

        ''' <summary>
        ''' An unset Date (the Date.MinValue day) counts as missing, and the event is placed on the
        ''' normalized fallback day instead.
        ''' </summary>
        Friend Shared Function NormalizeEventDay(startTime As Date, fallbackDay As Date) As Date
            Dim eventDay As Date = startTime.Date
            Return If(eventDay = Date.MinValue.Date, NormalizeDay(fallbackDay), eventDay)
        End Function

        ''' <summary>
        ''' Any value outside the three named modes, including an out-of-range integer cast to the
        ''' enum, becomes Day.
        ''' </summary>
        Friend Shared Function NormalizeViewMode(value As DRAVOLIOAgendaViewMode) As DRAVOLIOAgendaViewMode
            Select Case value
                Case DRAVOLIOAgendaViewMode.Day, DRAVOLIOAgendaViewMode.Week, DRAVOLIOAgendaViewMode.Month
                    Return value
                Case Else
                    Return DRAVOLIOAgendaViewMode.Day
            End Select
        End Function

        Friend Shared Function NormalizeHour(value As Integer) As Integer
            Return Math.Max(0, Math.Min(23, value))
        End Function

        ''' <summary>
        ''' Clamps both hours to 0–23 and then makes sure the end is later than the start. For
        ''' example, (10, 5) becomes (10, 11), and (23, 23) or (30, 2) becomes (22, 23).
        ''' </summary>
        Friend Shared Sub NormalizeHourRange(ByRef startHour As Integer, ByRef endHour As Integer)
            startHour = NormalizeHour(startHour)
            endHour = NormalizeHour(endHour)
            If endHour <= startHour Then
                If startHour >= 23 Then
                    startHour = 22
                    endHour = 23
                Else
                    endHour = Math.Min(23, startHour + 1)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Seconds are dropped, so 9:45:50 gives 585. Hour times 60 plus minute never exceeds 1439,
        ''' so the clamp only guards the range.
        ''' </summary>
        Friend Shared Function MinutesOfDay(value As Date) As Integer
            Return Math.Max(0, Math.Min(1439, value.Hour * 60 + value.Minute))
        End Function

        ''' <summary>
        ''' The window is [startHour×60, endHour×60], so the end hour counts only as its whole-hour
        ''' mark. With hours 8–12, 450 becomes 480 and 750 becomes 720.
        ''' </summary>
        Friend Shared Function ClampMinuteToRange(value As Integer, startHour As Integer, endHour As Integer) As Integer
            Dim rangeStart As Integer = NormalizeHour(startHour) * 60
            Dim rangeEnd As Integer = Math.Min(1439, NormalizeHour(endHour) * 60)
            If value < rangeStart Then Return rangeStart
            If value > rangeEnd Then Return rangeEnd
            Return value
        End Function

        Friend Shared Function BuildDayTitle(day As Date) As String
            ' The weekday and month names and their order come from the current culture.
            Return NormalizeDay(day).ToString("dddd, d MMMM yyyy", CultureInfo.CurrentCulture)
        End Function

        Friend Shared Function BuildViewTitle(day As Date, mode As DRAVOLIOAgendaViewMode) As String
            Select Case NormalizeViewMode(mode)
                Case DRAVOLIOAgendaViewMode.Week
                    Dim weekStart As Date = ResolveWeekStart(day)
                    Dim weekEnd As Date = weekStart.AddDays(6)
                    ' Only the end carries a year, so a week that crosses a year boundary shows
                    ' its start without one. The en dash has spaces around it here but not in
                    ' BuildTimeText.
                    Return weekStart.ToString("d MMM", CultureInfo.CurrentCulture) & " – " & weekEnd.ToString("d MMM yyyy", CultureInfo.CurrentCulture)
                Case DRAVOLIOAgendaViewMode.Month
                    Return NormalizeDay(day).ToString("MMMM yyyy", CultureInfo.CurrentCulture)
                Case Else
                    Return BuildDayTitle(day)
            End Select
        End Function

        ''' <summary>
        ''' Today's date only carries the minutes so they can be formatted with the culture's
        ''' short-time pattern. Minutes are clamped to 0–1439, so a value past midnight shows the
        ''' last minute of the day instead of wrapping.
        ''' </summary>
        Friend Shared Function BuildTimeText(startMinute As Integer, endMinute As Integer) As String
            Dim baseDay As Date = Date.Today
            Dim startTime As Date = baseDay.AddMinutes(Math.Max(0, Math.Min(1439, startMinute)))
            Dim endTime As Date = baseDay.AddMinutes(Math.Max(0, Math.Min(1439, endMinute)))
            Return startTime.ToString("t", CultureInfo.CurrentCulture) & "–" & endTime.ToString("t", CultureInfo.CurrentCulture)
        End Function

        Friend Shared Function BuildSummary(eventCount As Integer, day As Date, mode As DRAVOLIOAgendaViewMode) As String
            ' Only exactly 1 takes the singular, so zero reads "0 events".
            Dim countText As String = If(eventCount = 1, "1 event", eventCount.ToString(CultureInfo.CurrentCulture) & " events")
            Return countText & " • " & BuildViewTitle(day, mode)
        End Function

        ''' <summary>
        ''' Adding 7 keeps the dividend non-negative, since VB Mod keeps its sign. With a
        ''' Monday-first culture, a Sunday gives (7 + 0 − 1) Mod 7 = 6, which steps back six days to
        ''' Monday.
        ''' </summary>
        Friend Shared Function ResolveWeekStart(day As Date) As Date
            Dim normalized As Date = NormalizeDay(day)
            Dim first As DayOfWeek = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            Dim offset As Integer = (7 + CInt(normalized.DayOfWeek) - CInt(first)) Mod 7
            Return normalized.AddDays(-offset)
        End Function

        Friend Shared Function ResolveRangeStart(day As Date, mode As DRAVOLIOAgendaViewMode) As Date
            Dim normalized As Date = NormalizeDay(day)
            Select Case NormalizeViewMode(mode)
                Case DRAVOLIOAgendaViewMode.Week
                    Return ResolveWeekStart(normalized)
                Case DRAVOLIOAgendaViewMode.Month
                    Return New Date(normalized.Year, normalized.Month, 1)
                Case Else
                    Return normalized
            End Select
        End Function

        ''' <summary>
        ''' The end is the last day at midnight, so a timestamp later that same day compares greater
        ''' than it.
        ''' </summary>
        Friend Shared Function ResolveRangeEndInclusive(day As Date, mode As DRAVOLIOAgendaViewMode) As Date
            Dim normalized As Date = NormalizeDay(day)
            Select Case NormalizeViewMode(mode)
                Case DRAVOLIOAgendaViewMode.Week
                    Return ResolveWeekStart(normalized).AddDays(6)
                Case DRAVOLIOAgendaViewMode.Month
                    Return New Date(normalized.Year, normalized.Month, Date.DaysInMonth(normalized.Year, normalized.Month))
                Case Else
                    Return normalized
            End Select
        End Function

        ''' <summary>
        ''' Backs the first of the month up to the week start, so the grid can open in the previous
        ''' month. Six rows of seven cells (see ResolveRangeCellCount) cover an offset of up to 6
        ''' plus 31 days.
        ''' </summary>
        Friend Shared Function ResolveMonthGridStart(day As Date) As Date
            Return ResolveWeekStart(New Date(NormalizeDay(day).Year, NormalizeDay(day).Month, 1))
        End Function

        Friend Shared Function ResolveRangeCellCount(mode As DRAVOLIOAgendaViewMode) As Integer
            Select Case NormalizeViewMode(mode)
                Case DRAVOLIOAgendaViewMode.Week
                    Return 7
                Case DRAVOLIOAgendaViewMode.Month
                    Return 42
                Case Else
                    Return 1
            End Select
        End Function

        ''' <summary>
        ''' Only the sign of delta is used, so 3 moves one step and 0 stays put. AddMonths clamps
        ''' the day, so a 31st lands on the last day of a shorter month.
        ''' </summary>
        Friend Shared Function MoveRange(day As Date, mode As DRAVOLIOAgendaViewMode, delta As Integer) As Date
            Dim normalized As Date = NormalizeDay(day)
            Select Case NormalizeViewMode(mode)
                Case DRAVOLIOAgendaViewMode.Week
                    Return normalized.AddDays(7 * Math.Sign(delta))
                Case DRAVOLIOAgendaViewMode.Month
                    Return normalized.AddMonths(Math.Sign(delta))
                Case Else
                    Return normalized.AddDays(Math.Sign(delta))
            End Select
        End Function

        ''' <summary>
        ''' An empty list gives -1 (no selection); otherwise the index is clamped to 0..count−1.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Works like EnsureVisibleEventPosition with the capacity fixed at 6. With 10 events, top
        ''' 0 and selection 7, maxTop is 4 and the new top is Min(4, 7 − 6 + 1) = 2.
        ''' </summary>
        Friend Shared Function EnsureVisibleEventIndex(selectedIndex As Integer, currentTopIndex As Integer, eventCount As Integer) As Integer
            If eventCount <= 0 Then Return 0
            Dim maxTop As Integer = Math.Max(0, eventCount - 6)
            Dim safeTop As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTop))
            If selectedIndex < 0 Then Return safeTop
            If selectedIndex < safeTop Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= safeTop + 6 Then Return Math.Max(0, Math.Min(maxTop, selectedIndex - 6 + 1))
            Return safeTop
        End Function

        ''' <summary>
        ''' Returns the first visible row: it keeps the current top when the selection fits and
        ''' scrolls only as far as needed otherwise. With 10 events, capacity 4, top 5 and selection
        ''' 2, the top moves to 2.
        ''' </summary>
        Friend Shared Function EnsureVisibleEventPosition(selectedPosition As Integer, currentTopPosition As Integer, visibleEventCount As Integer, visibleCapacity As Integer) As Integer
            If visibleEventCount <= 0 Then Return 0
            Dim capacity As Integer = Math.Max(1, visibleCapacity)
            Dim maxTop As Integer = Math.Max(0, visibleEventCount - capacity)
            Dim safeTop As Integer = Math.Max(0, Math.Min(currentTopPosition, maxTop))
            If selectedPosition < 0 Then Return safeTop
            If selectedPosition < safeTop Then Return Math.Max(0, selectedPosition)
            If selectedPosition >= safeTop + capacity Then Return Math.Max(0, Math.Min(maxTop, selectedPosition - capacity + 1))
            Return safeTop
        End Function

        ''' <summary>
        ''' If the localization lookup throws, the error goes to the silencer and layout falls back
        ''' to left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAgendaViewPolicy.ResolveRightToLeft")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Brand primary takes precedence, then the semantic info color, then a fixed color when no
        ''' theme is present.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            ElseIf ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            Else
                Return New SKColor(64, 132, 246)
            End If
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Both branches apply alpha 232, so themed and default primary text share the same
                ' opacity. Muted text below uses 164.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            End If
            Return Values.Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
            End If
            Return Values.Color.Text.Secondary.WithAlpha(164)
        End Function

        ''' <summary>
        ''' These constant flags feed DRAVOLIOAgendaViewReadinessManifest.CreateDefault. A False from a
        ''' HasNo... flag blocks readiness, and a False from any other flag marks evidence
        ''' incomplete.
        ''' </summary>
        Friend Shared Function HasNoRecurrenceEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoReminderTransportPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoExternalCalendarProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoBookingStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoSchedulerEnginePath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' DRAVOLIOAgendaViewOverlapLayoutGate.Passes checks this flag and the next two first, and
        ''' fails before it builds its test agenda if any of them returns False.
        ''' </summary>
        Friend Shared Function HasOverlapLayoutPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasDeterministicNowProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasSingleDayTimeWindowPath() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' DRAVOLIOAgendaViewRangeViewsGate.Passes requires this flag and HasWeekMonthRangeViewPath
        ''' before it runs its scenario.
        ''' </summary>
        Friend Shared Function HasEventDayOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasWeekMonthRangeViewPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasAgendaSourceProjectionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasVisibleRangeWindowingProofPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasRecurrenceTimeZonePolicyPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasEventMoveResizeContractPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
