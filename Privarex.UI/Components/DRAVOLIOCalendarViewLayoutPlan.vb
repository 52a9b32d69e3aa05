' Turns a shared responsive layout profile into calendar sizes in device pixels, plus on/off
' choices for the header, its title and the weekday row. Create resolves a missing profile against
' the calendar thresholds. It multiplies base DIP sizes by the DPI and by the profile's chrome,
' gap and content scales, then hands the results to the private constructor. The constructor
' sanitises them into read-only properties, so nothing changes after construction.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Imports Privarex.UI.Layout

Namespace Components

	''' <summary>
	''' Dedicated calendar-view layout plan.
	''' The plan consumes a shared responsive profile and only owns calendar-specific
	''' sizing and visibility choices. The calendar view, header and grid remain separate
	''' specialists so preview and runtime rendering stay on the same path.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOCalendarViewLayoutPlan

		''' <summary>
		''' Used only when no profile is passed: the resolver then builds one from an empty context,
		''' an empty size and the default size, using these calendar limits.
		''' </summary>
		Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
		420.0F,
		420.0F,
		340.0F,
		320.0F,
		260.0F,
		250.0F,
		190.0F,
		190.0F)

		Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
		Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
		Friend ReadOnly Property Dpi As Single
		Friend ReadOnly Property PaddingPx As Single
		Friend ReadOnly Property HeaderHeightPx As Single
		Friend ReadOnly Property WeekdayHeightPx As Single
		Friend ReadOnly Property GridGapPx As Single
		Friend ReadOnly Property CellRadiusPx As Single
		Friend ReadOnly Property NavButtonSizePx As Single
		Friend ReadOnly Property ShowHeader As Boolean
		Friend ReadOnly Property ShowHeaderTitle As Boolean
		Friend ReadOnly Property ShowWeekdays As Boolean
		Friend ReadOnly Property UseShortWeekdayLabels As Boolean

		''' <summary>
		''' Only reachable through Create. Negative, NaN or infinite sizes are stored as zero, and
		''' Dpi falls back to 1 for non-positive or non-finite scales before the 0.64 floor applies.
		''' </summary>
		Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
						paddingPx As Single,
						headerHeightPx As Single,
						weekdayHeightPx As Single,
						gridGapPx As Single,
						cellRadiusPx As Single,
						navButtonSizePx As Single,
						showHeader As Boolean,
						showHeaderTitle As Boolean,
						showWeekdays As Boolean,
						useShortWeekdayLabels As Boolean)
			Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
			DRAVOLIOSizeLayoutIntegrationContext.Empty,
			SKSize.Empty,
			DRAVOLIOSize.Default,
			Thresholds))
			Me.ResponsiveProfile = resolvedProfile
			Me.Mode = resolvedProfile.Mode
			Me.Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
			Me.PaddingPx = PositiveOrZero(paddingPx)
			Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
			Me.WeekdayHeightPx = PositiveOrZero(weekdayHeightPx)
			Me.GridGapPx = PositiveOrZero(gridGapPx)
			Me.CellRadiusPx = PositiveOrZero(cellRadiusPx)
			Me.NavButtonSizePx = PositiveOrZero(navButtonSizePx)
			Me.ShowHeader = showHeader
			Me.ShowHeaderTitle = showHeaderTitle
			Me.ShowWeekdays = showWeekdays
			Me.UseShortWeekdayLabels = useShortWeekdayLabels
		End Sub

		Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOCalendarViewLayoutPlan
			Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
			DRAVOLIOSizeLayoutIntegrationContext.Empty,
			SKSize.Empty,
			DRAVOLIOSize.Default,
			Thresholds))
			' Each scale is floored at 0.64. For example, DpiScale 1.5 with ChromeScale 1 gives
			' chromeScale 1.5, so the header is 46×1.5 = 69 px, nav buttons 45 px and cell radius
			' 18 px.
			Dim dpi As Single = Math.Max(0.64F, resolvedProfile.DpiScale)
			Dim chromeScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ChromeScale)
			Dim gapScale As Single = Math.Max(0.64F, dpi * resolvedProfile.GapScale)
			Dim contentScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ContentScale)
			Dim showHeader As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
			' The title shows in Full and Dense modes; in any other non-collapsed mode it shows
			' only when at least 230 DIP of width is available.
			Dim showHeaderTitle As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
											  resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
											  resolvedProfile.AvailableSizeDip.Width >= 230.0F
			Dim showWeekdays As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
			' Full weekday labels appear only in Full mode.
			Dim useShortWeekdayLabels As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Full

			' Hidden header and weekday rows get zero height instead of their scaled base size.
			' With DpiScale 0.5 and GapScale 1, the floor yields gapScale 0.64, so padding is
			' 11.52 px and grid gap 3.84 px.
			Return New DRAVOLIOCalendarViewLayoutPlan(
			profile:=resolvedProfile,
			paddingPx:=18.0F * gapScale,
			headerHeightPx:=If(showHeader, 46.0F * chromeScale, 0.0F),
			weekdayHeightPx:=If(showWeekdays, 26.0F * contentScale, 0.0F),
			gridGapPx:=6.0F * gapScale,
			cellRadiusPx:=12.0F * chromeScale,
			navButtonSizePx:=30.0F * chromeScale,
			showHeader:=showHeader,
			showHeaderTitle:=showHeaderTitle,
			showWeekdays:=showWeekdays,
			useShortWeekdayLabels:=useShortWeekdayLabels)
		End Function

		''' <summary>
		''' Returns the fallback for zero, negative, NaN or infinite input.
		''' </summary>
		Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
			If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
			Return value
		End Function

		''' <summary>
		''' Zero passes through unchanged; only negative and non-finite values are replaced with 0.
		''' </summary>
		Private Shared Function PositiveOrZero(value As Single) As Single
			If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
			Return value
		End Function

	End Class

End Namespace
