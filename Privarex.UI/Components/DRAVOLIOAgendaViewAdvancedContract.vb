' Turns agenda event times and layout profiles into immutable value objects for the agenda view.
' CreateWindow projects a concrete start/end timestamp onto minutes of a single day, clamped to a
' visible hour range, and CreatePolicySnapshot runs a sample window through it to report whether
' the temporal policy is closed. Edit results and visible-event entries carry the same clamped
' minute pair. The range snapshot filters those entries into a read-only list and derives
' emptiness, boundedness and partial-coverage flags from its counts. The layout plan derives pixel
' sizes and section visibility from a responsive profile's mode, DPI and scale factors.
Imports System.Collections.ObjectModel
Imports Privarex.UI.Layout

Namespace Components

    ''' <summary>
    ''' Minute span of one event on one day. Every field is set once in the constructor and
    ''' normalized there, so holders can read it without further checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaVisualTimeWindow
        Friend Sub New(eventDay As Date,
                       startMinute As Integer,
                       endMinute As Integer,
                       isValid As Boolean,
                       boundarySummary As String)
            Me.EventDay = DRAVOLIOAgendaViewPolicy.NormalizeDay(eventDay)
            ' Both minutes are clamped to 0..1439, so a caller passing 1440 for midnight gets
            ' 1439.
            Me.StartMinute = Math.Max(0, Math.Min(1439, startMinute))
            Me.EndMinute = Math.Max(0, Math.Min(1439, endMinute))
            ' Validity is re-checked after clamping, so a caller passing True still gets an
            ' invalid window when the clamped span is empty. For example, 1500 and 1600 both clamp
            ' to 1439.
            Me.IsValid = isValid AndAlso Me.EndMinute > Me.StartMinute
            ' A null summary becomes an empty string, so readers never see Nothing.
            Me.BoundarySummary = If(boundarySummary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property EventDay As Date
        Friend ReadOnly Property StartMinute As Integer
        Friend ReadOnly Property EndMinute As Integer
        Friend ReadOnly Property IsValid As Boolean
        Friend ReadOnly Property BoundarySummary As String
        ''' <summary>
        ''' Never negative. An invalid window built with end before start reports 0 rather than a
        ''' negative span.
        ''' </summary>
        Friend ReadOnly Property DurationMinutes As Integer
            Get
                Return Math.Max(0, Me.EndMinute - Me.StartMinute)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Flags describing which temporal responsibilities the agenda takes on, plus the sample window
    ''' that was used to test projection.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaTemporalPolicySnapshot
        Friend Sub New(ownsRecurrenceExpansion As Boolean,
                       ownsTimeZoneDatabase As Boolean,
                       acceptsConcreteTimestamps As Boolean,
                       hasDeterministicWallClockProjection As Boolean,
                       hasDstBoundaryPolicy As Boolean,
                       hasDeterministicTestClock As Boolean,
                       sampleWindow As DRAVOLIOAgendaVisualTimeWindow)
            Me.OwnsRecurrenceExpansion = ownsRecurrenceExpansion
            Me.OwnsTimeZoneDatabase = ownsTimeZoneDatabase
            Me.AcceptsConcreteTimestamps = acceptsConcreteTimestamps
            Me.HasDeterministicWallClockProjection = hasDeterministicWallClockProjection
            Me.HasDstBoundaryPolicy = hasDstBoundaryPolicy
            Me.HasDeterministicTestClock = hasDeterministicTestClock
            Me.SampleWindow = sampleWindow
        End Sub

        Friend ReadOnly Property OwnsRecurrenceExpansion As Boolean
        Friend ReadOnly Property OwnsTimeZoneDatabase As Boolean
        Friend ReadOnly Property AcceptsConcreteTimestamps As Boolean
        Friend ReadOnly Property HasDeterministicWallClockProjection As Boolean
        Friend ReadOnly Property HasDstBoundaryPolicy As Boolean
        Friend ReadOnly Property HasDeterministicTestClock As Boolean
        Friend ReadOnly Property SampleWindow As DRAVOLIOAgendaVisualTimeWindow
        ''' <summary>
        ''' True only when recurrence expansion and the time-zone database are not owned, all four
        ''' capability flags are set, and the sample window exists and is valid. A single failing
        ''' condition makes the whole policy count as open.
        ''' </summary>
        Friend ReadOnly Property IsProductionPolicyClosed As Boolean
            Get
                Return Not Me.OwnsRecurrenceExpansion _
                    AndAlso Not Me.OwnsTimeZoneDatabase _
                    AndAlso Me.AcceptsConcreteTimestamps _
                    AndAlso Me.HasDeterministicWallClockProjection _
                    AndAlso Me.HasDstBoundaryPolicy _
                    AndAlso Me.HasDeterministicTestClock _
                    AndAlso Me.SampleWindow IsNot Nothing _
                    AndAlso Me.SampleWindow.IsValid
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Stateless helper with a private constructor, so it is used only through its Shared
    ''' functions.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaTemporalPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a visual window from two timestamps. Only their day and minute-of-day are used,
        ''' and the minutes are fitted into the visible hour range from startHour to endHour. The
        ''' result is marked invalid with a reason instead of throwing.
        ''' </summary>
        Friend Shared Function CreateWindow(startTime As Date,
                                            endTime As Date,
                                            fallbackDay As Date,
                                            startHour As Integer,
                                            endHour As Integer) As DRAVOLIOAgendaVisualTimeWindow
            Dim normalizedStartHour As Integer = startHour
            Dim normalizedEndHour As Integer = endHour
            ' The hour bounds are copied into locals before normalization, so the caller's
            ' arguments are left as they were.
            DRAVOLIOAgendaViewPolicy.NormalizeHourRange(normalizedStartHour, normalizedEndHour)

            ' Whole timestamps are compared, not minutes. An end on a later day passes this check
            ' even if its minute-of-day is earlier.
            If endTime <= startTime Then
                Return New DRAVOLIOAgendaVisualTimeWindow(DRAVOLIOAgendaViewPolicy.NormalizeEventDay(startTime, fallbackDay), 0, 0, False, "End must be after start.")
            End If

            Dim eventDay As Date = DRAVOLIOAgendaViewPolicy.NormalizeEventDay(startTime, fallbackDay)
            ' Both ends are clamped independently. An event lying wholly outside the visible hours
            ' can end up with equal start and end minutes.
            Dim startMinute As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(startTime), normalizedStartHour, normalizedEndHour)
            Dim endMinute As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(endTime), normalizedStartHour, normalizedEndHour)

            ' A collapsed span is widened to 30 minutes, but not past the range end. With hours 8
            ' to 18 and both ends clamped to 600, the end becomes min(1080, 630) = 630.
            If endMinute <= startMinute Then
                endMinute = Math.Min(normalizedEndHour * 60, startMinute + 30)
            End If

            ' The widening cannot help when the start sits at the range end. With hours 8 to 18
            ' and start at 1080, min(1080, 1110) = 1080 leaves the window empty, so it is returned
            ' as invalid.
            If endMinute <= startMinute Then
                Return New DRAVOLIOAgendaVisualTimeWindow(eventDay, startMinute, endMinute, False, "Window collapsed after visual-hour clamping.")
            End If

            Return New DRAVOLIOAgendaVisualTimeWindow(eventDay, startMinute, endMinute, True, "Concrete timestamp visual projection; recurrence and time-zone conversion remain upstream.")
        End Function

        ''' <summary>
        ''' Produces the policy snapshot by projecting a fixed sample interval on the anchor day and
        ''' checking that the supplied clock agrees with the anchor's date.
        ''' </summary>
        Friend Shared Function CreatePolicySnapshot(anchor As Date,
                                                    fallbackDay As Date,
                                                    startHour As Integer,
                                                    endHour As Integer,
                                                    deterministicClock As Func(Of Date)) As DRAVOLIOAgendaTemporalPolicySnapshot
            ' With no clock supplied, the anchor itself serves as the clock, so the date check
            ' below always passes.
            Dim safeClock As Func(Of Date) = If(deterministicClock, Function() anchor)
            Dim clockValue As Date = safeClock.Invoke()
            ' The sample starts at quarter past the clamped start hour on the anchor's date. For
            ' startHour 8 that is 08:15, and the line after makes the end 09:30.
            Dim sampleStart As New Date(anchor.Year, anchor.Month, anchor.Day, Math.Max(0, Math.Min(23, startHour)), 15, 0, DateTimeKind.Unspecified)
            Dim sampleEnd As Date = sampleStart.AddMinutes(75)
            Dim sampleWindow As DRAVOLIOAgendaVisualTimeWindow = CreateWindow(sampleStart, sampleEnd, fallbackDay, startHour, endHour)
            ' Only year, month and day are compared, so a clock that differs from the anchor by
            ' hours on the same date still matches.
            Dim clockMatchesAnchor As Boolean = clockValue.Year = anchor.Year AndAlso clockValue.Month = anchor.Month AndAlso clockValue.Day = anchor.Day

            ' The first five flags are fixed. IsProductionPolicyClosed therefore depends only on
            ' the clock match and the sample window's validity.
            Return New DRAVOLIOAgendaTemporalPolicySnapshot(False, False, True, True, True, clockMatchesAnchor, sampleWindow)
        End Function
    End Class

    ''' <summary>
    ''' Outcome of an edit to one event. The key and reason are trimmed, with null becoming empty,
    ''' the day is normalized and the minutes are clamped to 0..1439. No consistency check is made
    ''' between Accepted and the span.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaEventEditResult
        Friend Sub New(accepted As Boolean,
                       eventKey As String,
                       eventDay As Date,
                       startMinute As Integer,
                       endMinute As Integer,
                       detachedSource As Boolean,
                       reason As String)
            Me.Accepted = accepted
            Me.EventKey = If(eventKey, String.Empty).Trim()
            Me.EventDay = DRAVOLIOAgendaViewPolicy.NormalizeDay(eventDay)
            Me.StartMinute = Math.Max(0, Math.Min(1439, startMinute))
            Me.EndMinute = Math.Max(0, Math.Min(1439, endMinute))
            Me.DetachedSource = detachedSource
            Me.Reason = If(reason, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Accepted As Boolean
        Friend ReadOnly Property EventKey As String
        Friend ReadOnly Property EventDay As Date
        Friend ReadOnly Property StartMinute As Integer
        Friend ReadOnly Property EndMinute As Integer
        Friend ReadOnly Property DetachedSource As Boolean
        Friend ReadOnly Property Reason As String
        Friend ReadOnly Property DurationMinutes As Integer
            Get
                Return Math.Max(0, Me.EndMinute - Me.StartMinute)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One realized event in a visible range, holding a trimmed key, a normalized day and minutes
    ''' clamped to 0..1439.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaVisibleEventWindowEntry
        Friend Sub New(eventKey As String, eventDay As Date, startMinute As Integer, endMinute As Integer)
            Me.EventKey = Normalize(eventKey)
            Me.EventDay = DRAVOLIOAgendaViewPolicy.NormalizeDay(eventDay)
            Me.StartMinute = Math.Max(0, Math.Min(1439, startMinute))
            Me.EndMinute = Math.Max(0, Math.Min(1439, endMinute))
        End Sub

        Friend ReadOnly Property EventKey As String
        Friend ReadOnly Property EventDay As Date
        Friend ReadOnly Property StartMinute As Integer
        Friend ReadOnly Property EndMinute As Integer
        ''' <summary>
        ''' An entry needs a non-blank key and a positive span. The range snapshot drops entries
        ''' that fail this.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return Me.EventKey.Length > 0 AndAlso Me.EndMinute > Me.StartMinute
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Immutable view of which events are realized for the current visible range, together with the
    ''' counts the projection reported for that range.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaVisibleRangeWindowSnapshot
        Friend Sub New(mode As DRAVOLIOAgendaViewMode,
                       rangeStart As Date,
                       rangeEnd As Date,
                       firstVisiblePosition As Integer,
                       lastVisiblePosition As Integer,
                       totalEvents As Integer,
                       visibleEventCount As Integer,
                       requestedEventCapacity As Integer,
                       projectionRevision As Integer,
                       events As IEnumerable(Of DRAVOLIOAgendaVisibleEventWindowEntry))
            Me.Mode = DRAVOLIOAgendaViewPolicy.NormalizeViewMode(mode)
            Me.RangeStart = DRAVOLIOAgendaViewPolicy.NormalizeDay(rangeStart)
            Me.RangeEnd = DRAVOLIOAgendaViewPolicy.NormalizeDay(rangeEnd)
            ' The first position is floored at 0, while the last position and the projection
            ' revision are kept as given.
            Me.FirstVisiblePosition = Math.Max(0, firstVisiblePosition)
            Me.LastVisiblePosition = lastVisiblePosition
            Me.TotalEvents = Math.Max(0, totalEvents)
            Me.VisibleEventCount = Math.Max(0, visibleEventCount)
            ' Capacity is floored at 1, so IsBounded always compares against a positive limit.
            Me.RequestedEventCapacity = Math.Max(1, requestedEventCapacity)
            Me.ProjectionRevision = projectionRevision

            ' Null and invalid entries are dropped here, so every entry in RealizedEvents has a
            ' non-empty key and end after start.
            Dim safeEvents As New List(Of DRAVOLIOAgendaVisibleEventWindowEntry)()
            If events IsNot Nothing Then
                For Each entry As DRAVOLIOAgendaVisibleEventWindowEntry In events
                    If entry IsNot Nothing AndAlso entry.IsValid Then safeEvents.Add(entry)
                Next
            End If
            ' The filtered entries are copied into an array before wrapping, so later changes to
            ' the caller's sequence do not reach the snapshot.
            Me._events = New ReadOnlyCollection(Of DRAVOLIOAgendaVisibleEventWindowEntry)(safeEvents.ToArray())
        End Sub

        Friend ReadOnly Property Mode As DRAVOLIOAgendaViewMode
        Friend ReadOnly Property RangeStart As Date
        Friend ReadOnly Property RangeEnd As Date
        Friend ReadOnly Property FirstVisiblePosition As Integer
        Friend ReadOnly Property LastVisiblePosition As Integer
        Friend ReadOnly Property TotalEvents As Integer
        Friend ReadOnly Property VisibleEventCount As Integer
        Friend ReadOnly Property RequestedEventCapacity As Integer
        Friend ReadOnly Property ProjectionRevision As Integer
        Friend ReadOnly Property RealizedEvents As IReadOnlyList(Of DRAVOLIOAgendaVisibleEventWindowEntry)
            Get
                Return Me._events
            End Get
        End Property
        Friend ReadOnly Property RealizedEventCount As Integer
            Get
                Return Me._events.Count
            End Get
        End Property
        ''' <summary>
        ''' Empty when any of the three counts is zero. A snapshot with 10 total events but no
        ''' realized entries counts as empty.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return Me.TotalEvents <= 0 OrElse Me.VisibleEventCount <= 0 OrElse Me.RealizedEventCount <= 0
            End Get
        End Property
        ''' <summary>
        ''' Realized entries may not exceed either the requested capacity or the reported visible
        ''' count. Reported counts smaller than the filtered list make this False.
        ''' </summary>
        Friend ReadOnly Property IsBounded As Boolean
            Get
                Return Me.RealizedEventCount <= Me.RequestedEventCapacity AndAlso Me.RealizedEventCount <= Me.VisibleEventCount
            End Get
        End Property
        ''' <summary>
        ''' True when either reported count is larger than the realized list. For example, 40 total
        ''' events with 6 realized entries covers only part of the agenda.
        ''' </summary>
        Friend ReadOnly Property CoversPartialAgenda As Boolean
            Get
                Return Me.TotalEvents > Me.RealizedEventCount OrElse Me.VisibleEventCount > Me.RealizedEventCount
            End Get
        End Property

        ''' <summary>
        ''' Matches the trimmed key against the entries with ordinal, case-insensitive comparison,
        ''' so " Ev1 " finds "ev1". A blank key returns False without scanning.
        ''' </summary>
        Friend Function ContainsEvent(eventKey As String) As Boolean
            Dim normalizedKey As String = If(eventKey, String.Empty).Trim()
            If normalizedKey.Length = 0 Then Return False

            For Each entry As DRAVOLIOAgendaVisibleEventWindowEntry In Me._events
                If entry IsNot Nothing AndAlso String.Equals(entry.EventKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private ReadOnly _events As IReadOnlyList(Of DRAVOLIOAgendaVisibleEventWindowEntry)
    End Class

    ''' <summary>
    ''' Dense grouped Agenda geometry plan.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaViewLayoutPlan

        ''' <summary>
        ''' Shared breakpoints passed to the resolver when a fallback profile has to be built for a
        ''' missing profile.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            760.0F,
            460.0F,
            430.0F,
            320.0F,
            300.0F,
            230.0F,
            210.0F,
            150.0F)

        ''' <summary>
        ''' All sizes arrive already scaled from Create. The constructor only guards them: NaN,
        ''' infinite and negative values become 0, and row height and visible rows keep their
        ''' minimums.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        footerHeightPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        eventRadiusPx As Single,
                        timeRailWidthPx As Single,
                        timePillWidthPx As Single,
                        timePillHeightPx As Single,
                        navButtonSizePx As Single,
                        maxVisibleRows As Integer,
                        showHeader As Boolean,
                        showHeaderSubtitle As Boolean,
                        showFooter As Boolean,
                        showTimeRail As Boolean,
                        showEventDetail As Boolean)
            ' A null profile is replaced by one resolved from an empty context and size with the
            ' default size setting, so Mode and the other profile values always exist.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                                                 SkiaSharp.SKSize.Empty,
                                                                                                                 DRAVOLIOSize.Default,
                                                                                                                 Thresholds))
            Me.ResponsiveProfile = safeProfile
            Me.Mode = safeProfile.Mode
            ' DPI falls back to 1.0 when non-positive or not finite and is then floored at 0.64.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            ' Row height never drops below 24, even when the scaled value is smaller or invalid.
            Me.RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            Me.RowGapPx = PositiveOrZero(rowGapPx)
            Me.EventRadiusPx = PositiveOrZero(eventRadiusPx)
            Me.TimeRailWidthPx = PositiveOrZero(timeRailWidthPx)
            Me.TimePillWidthPx = PositiveOrZero(timePillWidthPx)
            Me.TimePillHeightPx = PositiveOrZero(timePillHeightPx)
            Me.NavButtonSizePx = PositiveOrZero(navButtonSizePx)
            Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
            Me.ShowHeader = showHeader
            Me.ShowHeaderSubtitle = showHeaderSubtitle
            Me.ShowFooter = showFooter
            Me.ShowTimeRail = showTimeRail
            Me.ShowEventDetail = showEventDetail
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property EventRadiusPx As Single
        Friend ReadOnly Property TimeRailWidthPx As Single
        Friend ReadOnly Property TimePillWidthPx As Single
        Friend ReadOnly Property TimePillHeightPx As Single
        Friend ReadOnly Property NavButtonSizePx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowHeaderSubtitle As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowTimeRail As Boolean
        Friend ReadOnly Property ShowEventDetail As Boolean

        ''' <summary>
        ''' Computes every size as a base value times a scale and picks visibility flags from the
        ''' profile mode. The result goes through the private constructor's guards.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOAgendaViewLayoutPlan
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                                                 SkiaSharp.SKSize.Empty,
                                                                                                                 DRAVOLIOSize.Default,
                                                                                                                 Thresholds))
            ' Each scale is DPI times the profile's factor, floored at 0.64. With DpiScale 1.0 and
            ' ContentScale 0.5, contentScale is 0.64, so row height is 58 × 0.64 = 37.12.
            Dim dpiBase As Single = Math.Max(0.64F, safeProfile.DpiScale)
            Dim chromeScale As Single = Math.Max(0.64F, dpiBase * safeProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpiBase * safeProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpiBase * safeProfile.ContentScale)
            ' The header is hidden only in Collapsed mode. The subtitle, footer and event detail
            ' appear only in Full and Dense modes.
            Dim showHeader As Boolean = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showHeaderSubtitle As Boolean = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showFooter As Boolean = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            ' The time rail also needs at least 300 of available width. A Compact profile 280 wide
            ' gets no rail, and its width becomes 0.
            Dim showTimeRail As Boolean = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso safeProfile.AvailableSizeDip.Width >= 300.0F
            Dim showEventDetail As Boolean = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            ' Full shows 6 rows, Dense 5, Compact 4, and every other mode 3.
            Dim visibleRows As Integer = If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full, 6,
                                            If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, Math.Min(5, 6),
                                            If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact, 4, 3)))

            ' Hidden sections get 0 height or width, so the space they would take is not reserved.
            Return New DRAVOLIOAgendaViewLayoutPlan(
                profile:=safeProfile,
                paddingPx:=16.0F * gapScale,
                headerHeightPx:=If(showHeader, 54.0F * chromeScale, 0.0F),
                footerHeightPx:=If(showFooter, 26.0F * chromeScale, 0.0F),
                rowHeightPx:=58.0F * contentScale,
                rowGapPx:=8.0F * gapScale,
                eventRadiusPx:=14.0F * chromeScale,
                timeRailWidthPx:=If(showTimeRail, 86.0F * chromeScale, 0.0F),
                timePillWidthPx:=72.0F * chromeScale,
                timePillHeightPx:=24.0F * chromeScale,
                navButtonSizePx:=30.0F * chromeScale,
                maxVisibleRows:=visibleRows,
                showHeader:=showHeader,
                showHeaderSubtitle:=showHeaderSubtitle,
                showFooter:=showFooter,
                showTimeRail:=showTimeRail,
                showEventDetail:=showEventDetail)
        End Function

        ''' <summary>
        ''' Treats NaN, infinity, zero and negatives as missing and returns the fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, fallback, value)
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, zero passes through here. Only NaN, infinity and negatives are
        ''' replaced by 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function

    End Class

End Namespace
