' Draws and drives the drop-down calendar of a date picker: a six-week day grid, or a
' month-and-year selector, under a header with previous and next buttons and a clickable title.
' Each Render pass lays out the cells and records their rectangles and values in fixed arrays, and
' the mouse handlers hit-test against those recorded rectangles, so input always refers to what
' was last drawn. Selection, displayed month, selector mode and the year window are private state.
' Mouse, keyboard and navigation methods change that state, call InvalidateVisual and report
' through the two callbacks given to the constructor. A motion runner slides a highlight from the
' previously selected day to the new one while the new cell's own fill is held back.
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Composition
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Values
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Controls
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIODatePickerCalendarView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Days shows the 42-cell day grid; MonthYear replaces it with the month and year chip
        ''' grids and changes what the header buttons and PageUp/PageDown do.
        ''' </summary>
        Private Enum CalendarMode

            Days = 0
            MonthYear = 1

        End Enum

        ''' <summary>
        ''' Identifies which recorded region a point falls in. None is zero, which is also the Part
        ''' of a default HitTarget, so New HitTarget() means nothing hovered or pressed.
        ''' </summary>
        Private Enum HitPart

            None = 0
            PreviousMonth = 1
            NextMonth = 2
            DayCell = 3
            MonthYearTitle = 4
            MonthChip = 5
            YearChip = 6

        End Enum

        ''' <summary>
        ''' Resolved once for the type and shared by all instances; Render asserts it is consumable
        ''' before drawing and hands it to the shadow and acrylic surface painters.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODatePickerCalendarView))

        Private ReadOnly _owner As DRAVOLIODatePicker
        ''' <summary>
        ''' Called with the date part of a day when it is committed by a click or by Enter/Space;
        ''' keyboard arrow moves change the selection without calling it.
        ''' </summary>
        Private ReadOnly _onDateSelected As Action(Of Date)
        ''' <summary>
        ''' Called with the first of the month whenever the shown month may have changed: month
        ''' paging, applying a chip, or any keyboard move.
        ''' </summary>
        Private ReadOnly _onDisplayMonthChanged As Action(Of Date)

        Private ReadOnly _shadowPainter As DRAVOLIOShadowPainter = New DRAVOLIOShadowPainter()
        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' Stored dates carry no time part, because NormalizeNullableDate strips it, so comparisons
        ''' with grid days work by calendar day.
        ''' </summary>
        Private _selectedDate As Date?
        ''' <summary>
        ''' Always the first day of a month; DrawDays builds the grid from it and the month chips
        ''' use its year.
        ''' </summary>
        Private _displayMonth As Date
        Private _minimumDate As Date?
        Private _maximumDate As Date?
        Private _hoverTarget As HitTarget
        Private _pressedTarget As HitTarget
        Private _calendarMode As CalendarMode = CalendarMode.Days
        ''' <summary>
        ''' First year of the 20-year page shown in the selector; ResetYearWindow and MoveYearWindow
        ''' keep it within 100 years of the displayed year and within 1..9999.
        ''' </summary>
        Private _yearWindowStart As Integer
        ''' <summary>
        ''' Month used by the year chips, both to mark which years are allowed and as the month
        ''' applied when a year is clicked. It is resynced to the displayed month whenever that
        ''' month changes or the selector opens.
        ''' </summary>
        Private _pendingMonth As Integer
        ''' <summary>
        ''' Forty-two entries, six weeks of seven days. Render fills them with snapped cell
        ''' rectangles and dates, and HitTestTarget and ResolveCalendarDayRect read them back, so
        ''' they describe the last drawn frame.
        ''' </summary>
        Private ReadOnly _lastDayCells(41) As SKRect
        Private ReadOnly _lastDayDates(41) As Date
        Private _lastPreviousRect As SKRect
        Private _lastNextRect As SKRect
        Private _lastTitleRect As SKRect
        ''' <summary>
        ''' Twelve month slots and twenty year slots, written by the selector grids and cleared each
        ''' time the selector is drawn; a value of zero marks an empty slot.
        ''' </summary>
        Private ReadOnly _lastMonthCells(11) As SKRect
        Private ReadOnly _lastMonthValues(11) As Integer
        Private ReadOnly _lastYearCells(19) As SKRect
        Private ReadOnly _lastYearValues(19) As Integer
        ''' <summary>
        ''' Kept from the last Render so DrawDayCell and the motion overlay can read the selected
        ''' radius and ring stroke; both fall back to dpi-scaled defaults while it is Nothing.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIODatePickerCalendarLayoutPlan
        Private _calendarSelectionRunner As DRAVOLIOMotionTimelineRunner
        Private _calendarSelectionFromDate As Date?
        Private _calendarSelectionToDate As Date?
        ''' <summary>
        ''' Runs from 0 to 1 while the selection slides; 1 is the resting value restored whenever
        ''' motion stops with a reset.
        ''' </summary>
        Private _calendarSelectionProgress As Single = 1.0F
        ''' <summary>
        ''' True only between a started slide and its completion; while set, the target day's own
        ''' fill is held back and the overlay draws it instead.
        ''' </summary>
        Private _hasCalendarSelectionMotion As Boolean

        ''' <summary>
        ''' Index is the slot in the matching recorded array, or -1 for header parts. Value is the
        ''' date the part refers to, so SameHit can tell the same slot apart when it shows a
        ''' different date.
        ''' </summary>
        Private Structure HitTarget

            Friend Part As HitPart
            Friend Index As Integer
            Friend Value As Date

        End Structure

        ''' <summary>
        ''' The selector can page at most this many years either side of the displayed year; the
        ''' page size matches the 5 by 4 year grid and the length of the year arrays.
        ''' </summary>
        Private Const MonthYearWindowRadiusYears As Integer = 100
        Private Const MonthYearWindowPageSizeYears As Integer = 20

        ''' <summary>
        ''' Dates are normalized before use, the displayed month is forced to its first day, and the
        ''' pending month and year window are derived from it, so all view state agrees before the
        ''' first Render.
        ''' </summary>
        Friend Sub New(owner As DRAVOLIODatePicker, selectedDate As Date?, displayMonth As Date, minimumDate As Date?, maximumDate As Date?, onDateSelected As Action(Of Date), onDisplayMonthChanged As Action(Of Date))
            MyBase.New()
            _owner = owner
            _selectedDate = NormalizeNullableDate(selectedDate)
            _displayMonth = DRAVOLIODatePicker.FirstOfMonth(displayMonth)
            _minimumDate = NormalizeNullableDate(minimumDate)
            _maximumDate = NormalizeNullableDate(maximumDate)
            _pendingMonth = _displayMonth.Month
            ResetYearWindow()
            _onDateSelected = onDateSelected
            _onDisplayMonthChanged = onDisplayMonthChanged
        End Sub

        ''' <summary>
        ''' Both layout queries go through MeasureIntrinsicSize, with a missing measure context
        ''' replaced in CreateSizeContext, so preferred and minimum sizes come from the same result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Reports a fixed preferred size of 292 by 326 and a minimum of 248 by 326 with no
        ''' maximum, plus a 12-unit inset on every side; the shown month and mode do not affect the
        ''' measurement.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferred As SKSize = New SKSize(292.0F, 326.0F)
            Dim minimum As SKSize = New SKSize(248.0F, 326.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(preferred, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, sizeContext, False, False, New DRAVOLIOLayoutInset(12.0F, 12.0F, 12.0F, 12.0F), DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset, DRAVOLIOLayoutInset.Empty, False)
        End Function

        ''' <summary>
        ''' Draws shadow and surface first, then the header, then either the selector or the weekday
        ''' row and day grid. The early returns on tiny bounds or a missing theme or surface leave
        ''' the hit rectangles recorded in the previous frame in place.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim appTheme As IMASAppTheme = ctx.Theme
            If appTheme Is Nothing Then Return

            Dim surf As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface
            If surf Is Nothing Then Return

            ' The snapped rectangle is shared by the layout plan, the shadow and the surface, so
            ' all three use the same edges.
            Dim outerRect As SKRect = PixelSnap.SnapRectHalf(pixelBounds)
            Dim layoutPlan As DRAVOLIODatePickerCalendarLayoutPlan = DRAVOLIODatePickerCalendarLayoutPlan.Create(ctx, outerRect, SizeIntent)
            _lastLayoutPlan = layoutPlan
            Dim mdpi As Single = layoutPlan.MetricDpi

            ' Shadow and surface cover the whole snapped bounds before the content inset is
            ' applied.
            _shadowPainter.DrawLayeredShadow(canvas, outerRect, _contract, dpi, surf)
            _primitives.DrawAcrylicSurface(canvas, ctx, outerRect, dpi, _contract)

            ' Content starts OuterPadPx inside the surface; if the padding leaves no room, only
            ' shadow and surface are drawn.
            Dim content As SKRect = Inset(outerRect, layoutPlan.OuterPadPx)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            Dim text As IMASTextColorTheme = ctx.TextColorTheme
            Dim brand As IMASBrandTheme = ctx.BrandTheme
            Dim neutral As IMASNeutralTheme = ctx.NeutralTheme

            ' Each color falls back to a fixed SkiaSharp color when the matching theme part is
            ' Nothing, so a partial theme still renders. The on-brand color comes from the text
            ' theme, not the brand theme.
            Dim primaryText As SKColor = If(text Is Nothing, SKColors.Black, text.PrimaryText)
            Dim secondaryText As SKColor = If(text Is Nothing, SKColors.DimGray, text.SecondaryText)
            Dim mutedText As SKColor = If(text Is Nothing, SKColors.Gray, text.MutedText)
            Dim disabledText As SKColor = If(text Is Nothing, SKColors.Gray.WithAlpha(96), text.DisabledText)
            Dim brandPrimary As SKColor = If(brand Is Nothing, SKColors.DodgerBlue, brand.BrandPrimary)
            Dim onBrand As SKColor = If(text Is Nothing, SKColors.White, text.OnBrandPrimaryText)
            Dim border As SKColor = If(neutral Is Nothing, SKColors.Gray.WithAlpha(75), neutral.BorderSubtle)

            Dim headerRect As SKRect = New SKRect(content.Left, content.Top, content.Right, content.Top + layoutPlan.HeaderHeightPx)
            DrawHeader(canvas, ctx, headerRect, mdpi, layoutPlan, primaryText, secondaryText, border)
            ' In selector mode the day grid is not drawn at all; DrawMonthYearSelector clears the
            ' day targets, so stale day cells cannot be hit.
            If _calendarMode = CalendarMode.MonthYear Then
                Dim selectorTop As Single = headerRect.Bottom + layoutPlan.InnerPadPx * 0.55F
                Dim selectorRect As SKRect = New SKRect(content.Left, selectorTop, content.Right, content.Bottom)
                DrawMonthYearSelector(canvas, ctx, selectorRect, mdpi, layoutPlan, primaryText, secondaryText, mutedText, disabledText, brandPrimary, onBrand, border)
                Return
            End If

            ' The weekday row depends on the layout plan. Without it the grid starts right under
            ' the header; with it an extra cell gap separates the names from the first week.
            Dim weeksTop As Single = headerRect.Bottom + layoutPlan.InnerPadPx * 0.35F
            Dim weekdayBottom As Single = weeksTop
            If layoutPlan.ShowWeekdays Then
                Dim weekdayRect As SKRect = New SKRect(content.Left, weeksTop, content.Right, weeksTop + layoutPlan.WeekdayHeightPx)
                DrawWeekdays(canvas, ctx, weekdayRect, mdpi, mutedText)
                weekdayBottom = weekdayRect.Bottom + layoutPlan.CellGapPx
            End If

            Dim gridRect As SKRect = New SKRect(content.Left, weekdayBottom, content.Right, content.Bottom)
            DrawDays(canvas, ctx, gridRect, mdpi, layoutPlan, primaryText, secondaryText, mutedText, disabledText, brandPrimary, onBrand, border)
        End Sub

        ''' <summary>
        ''' Records the two navigation rectangles and the title rectangle for hit-testing on every
        ''' render, whichever mode is active, so the header stays clickable in both modes.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, header As SKRect, dpi As Single, plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor, border As SKColor)
            Dim nav As Single = plan.NavButtonSizePx
            ' Square buttons of the plan's nav size, flush with the header's left and right edges
            ' and centered vertically.
            _lastPreviousRect = PixelSnap.SnapRectHalf(New SKRect(header.Left, header.MidY - nav * 0.5F, header.Left + nav, header.MidY + nav * 0.5F))
            _lastNextRect = PixelSnap.SnapRectHalf(New SKRect(header.Right - nav, header.MidY - nav * 0.5F, header.Right, header.MidY + nav * 0.5F))
            DrawNavButton(canvas, ctx, _lastPreviousRect, dpi, "‹", secondaryText, IsSameHit(_hoverTarget, HitPart.PreviousMonth, -1), IsSameHit(_pressedTarget, HitPart.PreviousMonth, -1))
            DrawNavButton(canvas, ctx, _lastNextRect, dpi, "›", secondaryText, IsSameHit(_hoverTarget, HitPart.NextMonth, -1), IsSameHit(_pressedTarget, HitPart.NextMonth, -1))
            ' The title spans the space between the buttons less the inner padding on each side,
            ' trimmed by 2 dpi-scaled units at top and bottom.
            _lastTitleRect = PixelSnap.SnapRectHalf(New SKRect(_lastPreviousRect.Right + plan.InnerPadPx, header.Top + 2.0F * dpi, _lastNextRect.Left - plan.InnerPadPx, header.Bottom - 2.0F * dpi))
            Dim title As String = If(_calendarMode = CalendarMode.MonthYear, "Select month and year", _displayMonth.ToString("MMMM yyyy", CultureInfo.CurrentCulture))
            Dim titleHover As Boolean = IsSameHit(_hoverTarget, HitPart.MonthYearTitle, -1)
            Dim titlePressed As Boolean = IsSameHit(_pressedTarget, HitPart.MonthYearTitle, -1)
            Using p As SKPaint = New SKPaint()
                p.IsAntialias = True
                p.Style = SKPaintStyle.Fill
                ' Pressed wins over hover. In selector mode the title keeps the lighter tint even
                ' when the pointer is not over it.
                If titlePressed Then
                    p.Color = secondaryText.WithAlpha(54)
                    canvas.DrawRoundRect(_lastTitleRect, _lastTitleRect.Height * 0.36F, _lastTitleRect.Height * 0.36F, p)
                ElseIf titleHover OrElse _calendarMode = CalendarMode.MonthYear Then
                    p.Color = secondaryText.WithAlpha(34)
                    canvas.DrawRoundRect(_lastTitleRect, _lastTitleRect.Height * 0.36F, _lastTitleRect.Height * 0.36F, p)
                End If
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, title, _lastTitleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, primaryText, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            Using p As SKPaint = New SKPaint()
                p.IsAntialias = True
                p.Style = SKPaintStyle.Stroke
                p.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                p.Color = border.WithAlpha(90)
                ' A thin divider along the header's bottom edge separates it from the grid or
                ' selector below.
                canvas.DrawLine(header.Left, header.Bottom, header.Right, header.Bottom, p)
            End Using
        End Sub

        ''' <summary>
        ''' The tint appears only for hover or press; the glyph is drawn in the Title text style,
        ''' centered in the same rectangle, in every case.
        ''' </summary>
        Private Sub DrawNavButton(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, glyph As String, color As SKColor, hover As Boolean, pressed As Boolean)
            Using p As SKPaint = New SKPaint()
                p.IsAntialias = True
                p.Style = SKPaintStyle.Fill
                If pressed Then
                    p.Color = color.WithAlpha(54)
                    canvas.DrawRoundRect(rect, rect.Height * 0.35F, rect.Height * 0.35F, p)
                ElseIf hover Then
                    p.Color = color.WithAlpha(34)
                    canvas.DrawRoundRect(rect, rect.Height * 0.35F, rect.Height * 0.35F, p)
                End If
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, glyph, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, color, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Splits the area into a month block of MonthSelectorHeightPx, holding a label and a 4 by
        ''' 3 grid, and below it a year label and a 5 by 4 year grid that takes all the remaining
        ''' height. Clearing both day and selector targets first means a grid that gives up for
        ''' being too small leaves no hittable cells.
        ''' </summary>
        Private Sub DrawMonthYearSelector(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, selector As SKRect, dpi As Single, plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor, mutedText As SKColor, disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            selector = PixelSnap.SnapRectHalf(selector)
            ClearDayTargets()
            ClearSelectorTargets()
            ' The gap is the plan's cell gap, but no more than a twentieth of the smaller side, so
            ' a cramped selector still leaves room for cells.
            Dim gap As Single = Math.Min(plan.CellGapPx, Math.Max(0.0F, Math.Min(selector.Width / 20.0F, selector.Height / 20.0F)))
            Dim labelHeight As Single = plan.SelectorLabelHeightPx
            Dim monthHeight As Single = plan.MonthSelectorHeightPx
            Dim yearLabelTop As Single = selector.Top + monthHeight + gap * 1.8F
            Dim monthLabelRect As SKRect = New SKRect(selector.Left, selector.Top, selector.Right, selector.Top + monthHeight)
            Dim yearsTop As Single = yearLabelTop + labelHeight + gap * 0.7F
            Dim yearsRect As SKRect = New SKRect(selector.Left, yearsTop, selector.Right, selector.Bottom)

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Month", New SKRect(monthLabelRect.Left, monthLabelRect.Top, monthLabelRect.Right, monthLabelRect.Top + labelHeight), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, mutedText, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            Dim monthsRect As SKRect = New SKRect(monthLabelRect.Left, monthLabelRect.Top + labelHeight + gap * 0.7F, monthLabelRect.Right, monthLabelRect.Bottom)
            DrawMonthGrid(canvas, ctx, monthsRect, dpi, plan, primaryText, secondaryText, disabledText, brandPrimary, onBrand, border)

            Dim yearRangeRect As SKRect = New SKRect(selector.Left, yearLabelTop, selector.Right, yearLabelTop + labelHeight)
            ' Shows the inclusive page range; with a window start of 41 the label reads Year
            ' 41-60.
            Dim range As String = String.Format(CultureInfo.CurrentCulture, "Year {0}-{1}", _yearWindowStart, _yearWindowStart + MonthYearWindowPageSizeYears - 1)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, range, yearRangeRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, mutedText, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            DrawYearGrid(canvas, ctx, yearsRect, dpi, plan, primaryText, secondaryText, disabledText, brandPrimary, onBrand, border)
        End Sub

        ''' <summary>
        ''' Lays out twelve chips in 4 columns and 3 rows, with index i going to row i \ 4 and
        ''' column i Mod 4; index 5 is June, in row 1, column 1.
        ''' </summary>
        Private Sub DrawMonthGrid(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, grid As SKRect, dpi As Single, plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor, disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            Dim fmt As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            ' The gap is capped at a twelfth of the smaller side; three gaps per row and two per
            ' column are taken out before the rest is divided among the cells.
            Dim gap As Single = Math.Min(plan.CellGapPx, Math.Max(0.0F, Math.Min(grid.Width / 12.0F, grid.Height / 12.0F)))
            Dim cellWidth As Single = (grid.Width - gap * 3.0F) / 4.0F
            Dim cellHeight As Single = (grid.Height - gap * 2.0F) / 3.0F
            ' If the cells would be a pixel or less, nothing is drawn and the slots stay cleared.
            If cellWidth <= 1.0F OrElse cellHeight <= 1.0F OrElse grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then Return

            Dim i As Integer = 0
            Do While i <= 11
                Dim row As Integer = i \ 4
                Dim column As Integer = i Mod 4
                Dim month As Integer = i + 1
                Dim cell As SKRect = PixelSnap.SnapRectHalf(New SKRect(grid.Left + column * (cellWidth + gap), grid.Top + row * (cellHeight + gap), grid.Left + column * (cellWidth + gap) + cellWidth, grid.Top + row * (cellHeight + gap) + cellHeight))
                _lastMonthCells(i) = cell
                _lastMonthValues(i) = month
                Dim selected As Boolean = month = _pendingMonth
                ' A month is enabled when any of its days in the displayed year lies inside the
                ' allowed range, since IsMonthAllowed checks only for overlap.
                Dim allowed As Boolean = IsMonthAllowed(_displayMonth.Year, month)
                Dim hover As Boolean = IsSameHit(_hoverTarget, HitPart.MonthChip, i)
                Dim pressed As Boolean = IsSameHit(_pressedTarget, HitPart.MonthChip, i)
                ' The index is clamped in case a culture returns a shorter array, and a blank name
                ' falls back to the two-digit month number, such as 03 for March.
                Dim label As String = fmt.AbbreviatedMonthNames(Math.Max(0, Math.Min(fmt.AbbreviatedMonthNames.Length - 1, i)))
                If String.IsNullOrWhiteSpace(label) Then label = month.ToString("00", CultureInfo.CurrentCulture)
                Dim chipTextColor As SKColor = If(allowed, primaryText, disabledText)
                DrawSelectorChip(canvas, ctx, cell, dpi, label, selected, allowed, hover, pressed, chipTextColor, secondaryText, brandPrimary, onBrand, border)
                i += 1
            Loop
        End Sub

        ''' <summary>
        ''' Lays out the 20-year page in 5 columns by 4 rows; slot i holds the window start plus i,
        ''' so with start 41, slot 9 holds 50, in row 1, column 4.
        ''' </summary>
        Private Sub DrawYearGrid(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, grid As SKRect, dpi As Single, plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor, disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            ' The gap is capped at a fourteenth of the smaller side; four gaps across and three
            ' down are removed before sizing the cells.
            Dim gap As Single = Math.Min(plan.CellGapPx, Math.Max(0.0F, Math.Min(grid.Width / 14.0F, grid.Height / 14.0F)))
            Dim cellWidth As Single = (grid.Width - gap * 4.0F) / 5.0F
            Dim cellHeight As Single = (grid.Height - gap * 3.0F) / 4.0F
            If cellWidth <= 1.0F OrElse cellHeight <= 1.0F OrElse grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then Return

            Dim i As Integer = 0
            Do While i < MonthYearWindowPageSizeYears
                Dim row As Integer = i \ 5
                Dim column As Integer = i Mod 5
                Dim year As Integer = _yearWindowStart + i
                Dim cell As SKRect = PixelSnap.SnapRectHalf(New SKRect(grid.Left + column * (cellWidth + gap), grid.Top + row * (cellHeight + gap), grid.Left + column * (cellWidth + gap) + cellWidth, grid.Top + row * (cellHeight + gap) + cellHeight))
                _lastYearCells(i) = cell
                _lastYearValues(i) = year
                ' A year is enabled when the pending month of that year overlaps the allowed
                ' range, since that month is what a click would apply; the selected chip is the
                ' displayed year.
                Dim allowed As Boolean = IsMonthAllowed(year, _pendingMonth)
                Dim selected As Boolean = year = _displayMonth.Year
                Dim hover As Boolean = IsSameHit(_hoverTarget, HitPart.YearChip, i)
                Dim pressed As Boolean = IsSameHit(_pressedTarget, HitPart.YearChip, i)
                Dim chipTextColor As SKColor = If(allowed, primaryText, disabledText)
                DrawSelectorChip(canvas, ctx, cell, dpi, year.ToString(CultureInfo.CurrentCulture), selected, allowed, hover, pressed, chipTextColor, secondaryText, brandPrimary, onBrand, border)
                i += 1
            Loop
        End Sub

        ''' <summary>
        ''' Fill priority is selected, then pressed, then hover. Pressed and hover tints show only
        ''' on allowed chips, while a selected chip is filled even if disabled. The corner radius is
        ''' the larger of 5 dpi-scaled units and 28% of the chip height.
        ''' </summary>
        Private Sub DrawSelectorChip(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, cell As SKRect, dpi As Single, text As String, selected As Boolean, allowed As Boolean, hover As Boolean, pressed As Boolean, textColor As SKColor, secondaryText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            Dim radius As Single = Math.Max(5.0F * dpi, cell.Height * 0.28F)
            Using p As SKPaint = New SKPaint()
                p.IsAntialias = True
                If selected Then
                    p.Style = SKPaintStyle.Fill
                    p.Color = brandPrimary.WithAlpha(220)
                    canvas.DrawRoundRect(cell, radius, radius, p)
                ElseIf allowed AndAlso pressed Then
                    p.Style = SKPaintStyle.Fill
                    p.Color = brandPrimary.WithAlpha(54)
                    canvas.DrawRoundRect(cell, radius, radius, p)
                ElseIf allowed AndAlso hover Then
                    p.Style = SKPaintStyle.Fill
                    p.Color = brandPrimary.WithAlpha(34)
                    canvas.DrawRoundRect(cell, radius, radius, p)
                End If

                ' The selected chip also gets a ring drawn one dpi-scaled unit inside its edge.
                If selected Then
                    p.Style = SKPaintStyle.Stroke
                    p.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                    p.Color = border.WithAlpha(150)
                    canvas.DrawRoundRect(Inset(cell, 1.0F * dpi), radius, radius, p)
                End If
            End Using

            ' Selected chips use the on-brand text color over the brand fill; others use the
            ' allowed or disabled color passed in.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, cell, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, If(selected, onBrand, textColor), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Rotates the culture's abbreviated day names so the first column is the culture's first
        ''' day of week, matching the column offset used in DrawDays. With Monday first (value 1),
        ''' column 0 takes names(1) and column 6 wraps to names(0), Sunday.
        ''' </summary>
        Private Sub DrawWeekdays(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, row As SKRect, dpi As Single, color As SKColor)
            Dim fmt As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim names As String() = fmt.AbbreviatedDayNames
            Dim first As Integer = CInt(fmt.FirstDayOfWeek)
            Dim cellWidth As Single = row.Width / 7.0F
            Dim i As Integer = 0
            Do While i <= 6
                Dim name As String = names((first + i) Mod 7)
                Dim cell As SKRect = New SKRect(row.Left + i * cellWidth, row.Top, row.Left + (i + 1) * cellWidth, row.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, name, PixelSnap.SnapRectHalf(cell), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, color, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                i += 1
            Loop
        End Sub

        ''' <summary>
        ''' Builds six full weeks that start at the first column on or before the 1st of the
        ''' displayed month, so days from the neighboring months fill the leading and trailing
        ''' cells.
        ''' </summary>
        Private Sub DrawDays(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, grid As SKRect, dpi As Single, plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor, mutedText As SKColor, disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            Dim fmt As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim first As Date = _displayMonth
            ' Counts the columns before the 1st. If the month begins on a Wednesday (3) and the
            ' week begins on Monday (1), offset is (7 + 3 - 1) Mod 7 = 2, so the grid starts two
            ' days earlier, on Monday. Adding 7 keeps the value non-negative before Mod.
            Dim offset As Integer = (7 + CInt(first.DayOfWeek) - CInt(fmt.FirstDayOfWeek)) Mod 7
            Dim start As Date = first.AddDays(-offset)
            Dim gap As Single = Math.Min(plan.CellGapPx, Math.Max(0.0F, Math.Min(grid.Width / 18.0F, grid.Height / 18.0F)))
            Dim cellWidth As Single = (grid.Width - gap * 6.0F) / 7.0F
            ' The row height never drops below the plan's minimum, so six rows can extend past the
            ' grid's bottom when the area is short.
            Dim cellHeight As Single = Math.Max(plan.CellMinHeightPx, (grid.Height - gap * 5.0F) / 6.0F)
            ' On degenerate cells the recorded day targets are cleared rather than left from an
            ' earlier frame.
            If cellWidth <= 1.0F OrElse cellHeight <= 1.0F OrElse grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then
                ClearDayTargets()
                Return
            End If

            ' Read once per render, so every cell compares against the same day.
            Dim today As Date = Date.Today
            Dim i As Integer = 0
            Do While i <= 41
                Dim row As Integer = i \ 7
                Dim column As Integer = i Mod 7
                Dim value As Date = start.AddDays(i)
                Dim cell As SKRect = New SKRect(grid.Left + column * (cellWidth + gap), grid.Top + row * (cellHeight + gap), grid.Left + column * (cellWidth + gap) + cellWidth, grid.Top + row * (cellHeight + gap) + cellHeight)
                cell = PixelSnap.SnapRectHalf(cell)
                _lastDayCells(i) = cell
                _lastDayDates(i) = value
                Dim inMonth As Boolean = value.Month = _displayMonth.Month AndAlso value.Year = _displayMonth.Year
                Dim allowed As Boolean = IsDateAllowed(value)
                Dim selected As Boolean = _selectedDate.HasValue AndAlso _selectedDate.Value.Date = value.Date
                ' While a slide is running, the target day is drawn unselected and the overlay
                ' supplies its fill, so the highlight is not drawn twice.
                If selected AndAlso ShouldSuppressCalendarSelectionFill(value) Then selected = False
                Dim isToday As Boolean = today = value.Date
                Dim hover As Boolean = IsSameHit(_hoverTarget, HitPart.DayCell, i)
                Dim pressed As Boolean = IsSameHit(_pressedTarget, HitPart.DayCell, i)
                DrawDayCell(canvas, ctx, cell, dpi, value, inMonth, allowed, selected, isToday, hover, pressed, primaryText, secondaryText, mutedText, disabledText, brandPrimary, onBrand, border)
                i += 1
            Loop
            ' Drawn after all cells, so the moving highlight sits above them; it reads the
            ' rectangles recorded earlier in this pass.
            DrawCalendarSelectionMotionOverlay(canvas, dpi, brandPrimary, border)
        End Sub

        ''' <summary>
        ''' Text color priority is disabled first, then on-brand for the selected cell, then faded
        ''' muted text for days outside the displayed month, else primary. The today ring is drawn
        ''' only when the day is not showing the selected fill.
        ''' </summary>
        Private Sub DrawDayCell(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, cell As SKRect, dpi As Single, value As Date, inMonth As Boolean, allowed As Boolean, selected As Boolean, isToday As Boolean, hover As Boolean, pressed As Boolean, primaryText As SKColor, secondaryText As SKColor, mutedText As SKColor, disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            ' The corner radius is at least 4, taken from the last layout plan or 9 dpi-scaled
            ' units without one.
            Dim radius As Single = Math.Max(4.0F, If(_lastLayoutPlan Is Nothing, 9.0F * dpi, _lastLayoutPlan.SelectedRadiusPx))
            Using p As SKPaint = New SKPaint()
                p.IsAntialias = True
                If selected Then
                    p.Style = SKPaintStyle.Fill
                    p.Color = brandPrimary.WithAlpha(220)
                    canvas.DrawRoundRect(cell, radius, radius, p)
                ElseIf allowed AndAlso pressed Then
                    p.Style = SKPaintStyle.Fill
                    p.Color = brandPrimary.WithAlpha(54)
                    canvas.DrawRoundRect(cell, radius, radius, p)
                ElseIf allowed AndAlso hover Then
                    p.Style = SKPaintStyle.Fill
                    p.Color = brandPrimary.WithAlpha(34)
                    canvas.DrawRoundRect(cell, radius, radius, p)
                End If

                If isToday AndAlso Not selected Then
                    p.Style = SKPaintStyle.Stroke
                    p.StrokeWidth = Math.Max(1.0F, If(_lastLayoutPlan Is Nothing, 1.25F * dpi, _lastLayoutPlan.RingStrokePx))
                    p.Color = border.WithAlpha(180)
                    canvas.DrawRoundRect(Inset(cell, 1.0F * dpi), radius, radius, p)
                End If
            End Using

            Dim color As SKColor
            If Not allowed Then
                color = disabledText
            ElseIf selected Then
                color = onBrand
            ElseIf Not inMonth Then
                color = mutedText.WithAlpha(138)
            Else
                color = primaryText
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, value.Day.ToString(CultureInfo.CurrentCulture), cell, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, color, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Redraws only when the hovered target changes, not on every move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim target As HitTarget = HitTestTarget(ptPx)
            If Not SameHit(_hoverTarget, target) Then
                _hoverTarget = target
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only the left button starts a press, and focus is requested so keyboard commands work
        ''' after a click. The result is True only when the press landed on a part.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            RequestFocus()
            _pressedTarget = HitTestTarget(ptPx)
            InvalidateVisual()
            Return _pressedTarget.Part <> HitPart.None
        End Function

        ''' <summary>
        ''' An action runs only when press and release hit the same target, compared by part, slot
        ''' and date; releasing elsewhere cancels. The pressed state is cleared first, so the next
        ''' redraw shows no pressed tint.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            Dim pressed As HitTarget = _pressedTarget
            _pressedTarget = New HitTarget()
            Dim released As HitTarget = HitTestTarget(ptPx)
            If SameHit(pressed, released) Then
                Select Case released.Part
                    ' In selector mode the header buttons page the year window by 20 years instead
                    ' of moving the month.
                    Case HitPart.PreviousMonth
                        If _calendarMode = CalendarMode.MonthYear Then
                            MoveYearWindow(-MonthYearWindowPageSizeYears)
                        Else
                            MoveMonth(-1)
                        End If

                    Case HitPart.NextMonth
                        If _calendarMode = CalendarMode.MonthYear Then
                            MoveYearWindow(MonthYearWindowPageSizeYears)
                        Else
                            MoveMonth(1)
                        End If

                    Case HitPart.MonthYearTitle
                        ToggleMonthYearSelector()

                    ' Clicking a month applies it with the displayed year at once and returns to
                    ' the day grid; the index is checked against the array length before use.
                    Case HitPart.MonthChip
                        If released.Index >= 0 AndAlso released.Index < _lastMonthValues.Length Then
                            Dim month As Integer = Math.Max(1, Math.Min(12, _lastMonthValues(released.Index)))
                            ApplyMonthYear(_displayMonth.Year, month)
                        End If

                    ' Clicking a year applies it with the pending month, subject to the same range
                    ' check in ApplyMonthYear.
                    Case HitPart.YearChip
                        If released.Index >= 0 AndAlso released.Index < _lastYearValues.Length Then ApplyMonthYear(_lastYearValues(released.Index), _pendingMonth)

                    ' Disabled days ignore the click. The previous selection is captured first so
                    ' the slide can start from it, and the callback receives the date without its
                    ' time.
                    Case HitPart.DayCell
                        If IsDateAllowed(released.Value) Then
                            Dim previousDate As Date? = _selectedDate
                            _selectedDate = released.Value.Date
                            StartCalendarSelectionMotion(previousDate, _selectedDate)
                            _onDateSelected?.Invoke(released.Value.Date)
                        End If
                End Select
            End If

            InvalidateVisual()
            ' Reports the event as handled whenever the press had hit some part, even if the
            ' release cancelled it.
            Return pressed.Part <> HitPart.None
        End Function

        ''' <summary>
        ''' Leaving the control drops both hover and press, so a press that leaves cannot complete
        ''' on return.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            _hoverTarget = New HitTarget()
            _pressedTarget = New HitTarget()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A cancelled pointer sequence resets the same state as leaving.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            _hoverTarget = New HitTarget()
            _pressedTarget = New HitTarget()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Arrow keys move the selection by one day or one week in either mode; PageUp and PageDown
        ''' page months or year windows; Home and End jump to the first and last day of the
        ''' displayed month. Escape returns False in day mode, as does any unlisted key, leaving the
        ''' key unhandled.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Left
                    MoveKeyboardDate(-1)
                    Return True
                Case Keys.Right
                    MoveKeyboardDate(1)
                    Return True
                Case Keys.Up
                    MoveKeyboardDate(-7)
                    Return True
                Case Keys.Down
                    MoveKeyboardDate(7)
                    Return True
                Case Keys.PageUp
                    If _calendarMode = CalendarMode.MonthYear Then
                        MoveYearWindow(-MonthYearWindowPageSizeYears)
                    Else
                        MoveMonth(-1)
                    End If

                    Return True
                Case Keys.PageDown
                    If _calendarMode = CalendarMode.MonthYear Then
                        MoveYearWindow(MonthYearWindowPageSizeYears)
                    Else
                        MoveMonth(1)
                    End If

                    Return True
                Case Keys.Home
                    MoveKeyboardTo(New Date(_displayMonth.Year, _displayMonth.Month, 1))
                    Return True
                Case Keys.[End]
                    MoveKeyboardTo(New Date(_displayMonth.Year, _displayMonth.Month, Date.DaysInMonth(_displayMonth.Year, _displayMonth.Month)))
                    Return True
                ' In selector mode Enter and Space only close the selector. In day mode they
                ' commit the keyboard date, which is the selected day or else the first of the
                ' displayed month, if it is allowed.
                Case Keys.Enter, Keys.Space
                    If _calendarMode = CalendarMode.MonthYear Then
                        ToggleMonthYearSelector()
                    Else
                        Dim value As Date = ResolveKeyboardDate()
                        If IsDateAllowed(value) Then
                            Dim previousDate As Date? = _selectedDate
                            _selectedDate = value.Date
                            StartCalendarSelectionMotion(previousDate, _selectedDate)
                            _onDateSelected?.Invoke(value.Date)
                        End If
                    End If

                    Return True
                Case Keys.Escape
                    If _calendarMode <> CalendarMode.MonthYear Then Return False
                    _calendarMode = CalendarMode.Days
                    InvalidateVisual()
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Checks the header rectangles first, then, depending on mode, only the selector slots or
        ''' only the day cells, returning the first match in index order. A point outside everything
        ''' yields Part None, Index -1 and Date.MinValue.
        ''' </summary>
        Private Function HitTestTarget(ptPx As SKPoint) As HitTarget
            ' Header targets carry the month they point to, so SameHit sees a button as a
            ' different target once the displayed month has moved.
            If _lastPreviousRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.PreviousMonth, .Index = -1, .Value = _displayMonth.AddMonths(-1)}
            If _lastNextRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.NextMonth, .Index = -1, .Value = _displayMonth.AddMonths(1)}
            If _lastTitleRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.MonthYearTitle, .Index = -1, .Value = _displayMonth}
            If _calendarMode = CalendarMode.MonthYear Then
                Dim monthIndex As Integer = 0
                Dim monthEnd As Integer = _lastMonthCells.Length - 1
                Do While monthIndex <= monthEnd
                    If _lastMonthCells(monthIndex).Contains(ptPx.X, ptPx.Y) Then
                        ' Values are clamped into the valid month and year ranges before building
                        ' the Date, whose constructor rejects out-of-range parts.
                        Dim monthValue As Integer = Math.Max(1, Math.Min(12, _lastMonthValues(monthIndex)))
                        Return New HitTarget With {.Part = HitPart.MonthChip, .Index = monthIndex, .Value = New Date(_displayMonth.Year, monthValue, 1)}
                    End If

                    monthIndex += 1
                Loop

                Dim yearIndex As Integer = 0
                Dim yearEnd As Integer = _lastYearCells.Length - 1
                Do While yearIndex <= yearEnd
                    If _lastYearCells(yearIndex).Contains(ptPx.X, ptPx.Y) Then
                        Dim yearValue As Integer = Math.Max(1, Math.Min(9999, _lastYearValues(yearIndex)))
                        Return New HitTarget With {.Part = HitPart.YearChip, .Index = yearIndex, .Value = New Date(yearValue, Math.Max(1, Math.Min(12, _pendingMonth)), 1)}
                    End If

                    yearIndex += 1
                Loop

                Return New HitTarget With {.Part = HitPart.None, .Index = -1, .Value = Date.MinValue}
            End If

            Dim i As Integer = 0
            Dim maxIndex As Integer = _lastDayCells.Length - 1
            Do While i <= maxIndex
                If _lastDayCells(i).Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.DayCell, .Index = i, .Value = _lastDayDates(i)}
                i += 1
            Loop

            Return New HitTarget With {.Part = HitPart.None, .Index = -1, .Value = Date.MinValue}
        End Function

        ''' <summary>
        ''' Compares only the date part of Value, so a slot matches itself across times of day but
        ''' not after it starts showing another date.
        ''' </summary>
        Private Shared Function SameHit(a As HitTarget, b As HitTarget) As Boolean
            Return a.Part = b.Part AndAlso a.Index = b.Index AndAlso a.Value.Date = b.Value.Date
        End Function

        ''' <summary>
        ''' A negative index matches any slot of the given part; header parts pass -1.
        ''' </summary>
        Private Shared Function IsSameHit(target As HitTarget, part As HitPart, index As Integer) As Boolean
            Return target.Part = part AndAlso (index < 0 OrElse target.Index = index)
        End Function

        ''' <summary>
        ''' Moves the displayed month, resyncs the pending month and year window to it and reports
        ''' the new month; the selected date is left unchanged.
        ''' </summary>
        Private Sub MoveMonth(delta As Integer)
            _displayMonth = _displayMonth.AddMonths(delta)
            _pendingMonth = _displayMonth.Month
            ResetYearWindow()
            _onDisplayMonthChanged?.Invoke(_displayMonth)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Opening the selector resyncs the pending month and recenters the year window on the
        ''' displayed year; closing it keeps the displayed month as it is.
        ''' </summary>
        Private Sub ToggleMonthYearSelector()
            If _calendarMode = CalendarMode.MonthYear Then
                _calendarMode = CalendarMode.Days
            Else
                _calendarMode = CalendarMode.MonthYear
                _pendingMonth = _displayMonth.Month
                ResetYearWindow()
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Places the displayed year in the tenth slot where possible while keeping the page within
        ''' 100 years of it and inside 1..9999. For year 50: minStart 1, maxStart 150, highestStart
        ''' 131, start 41, page 41-60. For year 9990: minStart 9890, maxStart 9999, highestStart
        ''' 9980, start 9980, so the page ends at 9999.
        ''' </summary>
        Private Sub ResetYearWindow()
            Dim minStart As Integer = Math.Max(1, _displayMonth.Year - MonthYearWindowRadiusYears)
            Dim maxStart As Integer = Math.Min(9999, _displayMonth.Year + MonthYearWindowRadiusYears)
            Dim highestStart As Integer = Math.Max(minStart, maxStart - MonthYearWindowPageSizeYears + 1)
            _yearWindowStart = Math.Max(minStart, Math.Min(highestStart, _displayMonth.Year - 9))
        End Sub

        ''' <summary>
        ''' Pages by deltaYears within the same bounds as ResetYearWindow; for displayed year 50,
        ''' paging back from 41 gives 21, then 1, and further pages stay at 1.
        ''' </summary>
        Private Sub MoveYearWindow(deltaYears As Integer)
            Dim minStart As Integer = Math.Max(1, _displayMonth.Year - MonthYearWindowRadiusYears)
            Dim maxStart As Integer = Math.Min(9999, _displayMonth.Year + MonthYearWindowRadiusYears)
            Dim highestStart As Integer = Math.Max(minStart, maxStart - MonthYearWindowPageSizeYears + 1)
            _yearWindowStart = Math.Max(minStart, Math.Min(highestStart, _yearWindowStart + deltaYears))
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clamps both parts into range and rejects a month with no allowed day. On success it
        ''' shows that month, closes the selector and reports the change; a rejected click leaves
        ''' the selector open.
        ''' </summary>
        Private Sub ApplyMonthYear(yearValue As Integer, monthValue As Integer)
            yearValue = Math.Max(1, Math.Min(9999, yearValue))
            monthValue = Math.Max(1, Math.Min(12, monthValue))
            If Not IsMonthAllowed(yearValue, monthValue) Then Return
            _displayMonth = New Date(yearValue, monthValue, 1)
            _pendingMonth = _displayMonth.Month
            _calendarMode = CalendarMode.Days
            ResetYearWindow()
            _onDisplayMonthChanged?.Invoke(_displayMonth)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Steps from the selected day, or from the first of the displayed month when nothing is
        ''' selected.
        ''' </summary>
        Private Sub MoveKeyboardDate(deltaDays As Integer)
            MoveKeyboardTo(ResolveKeyboardDate().AddDays(deltaDays))
        End Sub

        ''' <summary>
        ''' Selects the target day, moved to the nearest bound when outside the range, and moves the
        ''' displayed month to contain it. The date callback is not called; the month callback fires
        ''' even when the month is unchanged.
        ''' </summary>
        Private Sub MoveKeyboardTo(value As Date)
            Dim targetDate As Date = value.Date
            If Not IsDateAllowed(targetDate) Then targetDate = ClampToRange(targetDate)
            Dim previousDate As Date? = _selectedDate
            _selectedDate = targetDate
            _displayMonth = DRAVOLIODatePicker.FirstOfMonth(targetDate)
            StartCalendarSelectionMotion(previousDate, _selectedDate)
            _pendingMonth = _displayMonth.Month
            ResetYearWindow()
            _onDisplayMonthChanged?.Invoke(_displayMonth)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Used as the starting point for keyboard moves and for Enter/Space.
        ''' </summary>
        Private Function ResolveKeyboardDate() As Date
            If _selectedDate.HasValue Then Return _selectedDate.Value.Date
            Return _displayMonth
        End Function

        ''' <summary>
        ''' Both bounds are inclusive and either may be absent.
        ''' </summary>
        Private Function IsDateAllowed(value As Date) As Boolean
            Dim v As Date = value.Date
            If _minimumDate.HasValue AndAlso v < _minimumDate.Value Then Return False
            If _maximumDate.HasValue AndAlso v > _maximumDate.Value Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Raises the value to the minimum, then lowers it to the maximum; the maximum check runs
        ''' last, so it wins if both apply.
        ''' </summary>
        Private Function ClampToRange(value As Date) As Date
            Dim result As Date = value.Date
            If _minimumDate.HasValue AndAlso result < _minimumDate.Value Then result = _minimumDate.Value
            If _maximumDate.HasValue AndAlso result > _maximumDate.Value Then result = _maximumDate.Value
            Return result
        End Function

        ''' <summary>
        ''' A month is allowed when it overlaps the range at all: its last day must not be before
        ''' the minimum and its first day must not be after the maximum. With a minimum on the 15th
        ''' of a month, that month stays allowed and only earlier months are disabled.
        ''' </summary>
        Private Function IsMonthAllowed(yearValue As Integer, monthValue As Integer) As Boolean
            yearValue = Math.Max(1, Math.Min(9999, yearValue))
            monthValue = Math.Max(1, Math.Min(12, monthValue))
            Dim first As Date = New Date(yearValue, monthValue, 1)
            Dim last As Date = New Date(yearValue, monthValue, Date.DaysInMonth(yearValue, monthValue))
            If _minimumDate.HasValue AndAlso last < _minimumDate.Value.Date Then Return False
            If _maximumDate.HasValue AndAlso first > _maximumDate.Value.Date Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Drops the time of day and keeps Nothing as Nothing.
        ''' </summary>
        Private Shared Function NormalizeNullableDate(value As Date?) As Date?
            If Not value.HasValue Then Return Nothing
            Return value.Value.Date
        End Function

        ''' <summary>
        ''' Stops any running slide without clearing its dates, then starts a new one only when both
        ''' dates exist and differ. If the motion plan declines to animate, the completion handler
        ''' runs at once and resets the state, so the selection simply jumps.
        ''' </summary>
        Private Sub StartCalendarSelectionMotion(previousDate As Date?, nextDate As Date?)
            StopCalendarSelectionMotion(False)
            If Not previousDate.HasValue OrElse Not nextDate.HasValue Then
                _hasCalendarSelectionMotion = False
                _calendarSelectionProgress = 1.0F
                Return
            End If

            If previousDate.Value.Date = nextDate.Value.Date Then
                _hasCalendarSelectionMotion = False
                _calendarSelectionProgress = 1.0F
                Return
            End If

            _calendarSelectionFromDate = previousDate.Value.Date
            _calendarSelectionToDate = nextDate.Value.Date
            _calendarSelectionProgress = 0.0F
            _hasCalendarSelectionMotion = True
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteCalendarSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner redraws through InvalidateVisual, feeds frames to
            ' ApplyCalendarSelectionMotionFrame and finishes with
            ' CompleteCalendarSelectionMotionFrame. The stored reference lets the next selection
            ' or Dispose stop it.
            _calendarSelectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIODatePickerCalendarView.Selection", plan, AddressOf InvalidateVisual, AddressOf ApplyCalendarSelectionMotionFrame, AddressOf CompleteCalendarSelectionMotionFrame, Nothing)
            _calendarSelectionRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clamps the frame value into the progress range; a Nothing frame is ignored.
        ''' </summary>
        Private Sub ApplyCalendarSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _calendarSelectionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasCalendarSelectionMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Completion resets all motion state, so the target day is drawn with its normal selected
        ''' fill on the next render.
        ''' </summary>
        Private Sub CompleteCalendarSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            StopCalendarSelectionMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The runner is disposed and dropped in every case. resetState also clears the dates and
        ''' returns progress to 1, which ends the fill hold-back and the overlay.
        ''' </summary>
        Private Sub StopCalendarSelectionMotion(resetState As Boolean)
            If _calendarSelectionRunner IsNot Nothing Then
                _calendarSelectionRunner.Dispose()
                _calendarSelectionRunner = Nothing
            End If

            If resetState Then
                _calendarSelectionFromDate = Nothing
                _calendarSelectionToDate = Nothing
                _calendarSelectionProgress = 1.0F
                _hasCalendarSelectionMotion = False
            End If
        End Sub

        ''' <summary>
        ''' Only the slide's target day loses its fill; every other day draws normally.
        ''' </summary>
        Private Function ShouldSuppressCalendarSelectionFill(value As Date) As Boolean
            If Not _hasCalendarSelectionMotion OrElse Not _calendarSelectionToDate.HasValue Then Return False
            Return _calendarSelectionToDate.Value.Date = value.Date
        End Function

        ''' <summary>
        ''' Draws one rounded rectangle placed between the previous and the new day cells by the
        ''' current progress, with the same fill alpha as a selected cell plus a faint inner border.
        ''' </summary>
        Private Sub DrawCalendarSelectionMotionOverlay(canvas As SKCanvas, dpi As Single, fillColor As SKColor, borderColor As SKColor)
            If canvas Is Nothing OrElse Not _hasCalendarSelectionMotion OrElse Not _calendarSelectionFromDate.HasValue OrElse Not _calendarSelectionToDate.HasValue Then Return

            Dim fromRect As SKRect = ResolveCalendarDayRect(_calendarSelectionFromDate.Value.Date)
            Dim toRect As SKRect = ResolveCalendarDayRect(_calendarSelectionToDate.Value.Date)
            ' The overlay uses cell rects from the current 42-cell grid. If the source date is not
            ' in that grid, the overlay starts at the target cell. If the target date is not in
            ' that grid, the rect is empty and no overlay is drawn for the frame.
            If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F Then fromRect = toRect
            If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then Return

            ' Clamped again so a stored value outside 0..1 cannot push the rectangle past either
            ' cell.
            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_calendarSelectionProgress)
            Dim rect As SKRect = PixelSnap.SnapRectHalf(LerpRect(fromRect, toRect, progress))
            Dim radius As Single = Math.Max(4.0F, If(_lastLayoutPlan Is Nothing, 9.0F * dpi, _lastLayoutPlan.SelectedRadiusPx))
            Using glowPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor.WithAlpha(220),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(rect, radius, radius, glowPaint)
            End Using

            Using borderPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = borderColor.WithAlpha(105)
            }
                canvas.DrawRoundRect(Inset(rect, 1.0F * dpi), radius, radius, borderPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Linear search over the 42 recorded dates; returns SKRect.Empty when the date is not in
        ''' the grid, which the overlay treats as too small to draw.
        ''' </summary>
        Private Function ResolveCalendarDayRect(value As Date) As SKRect
            Dim i As Integer = 0
            Dim maxIndex As Integer = _lastDayDates.Length - 1
            Do While i <= maxIndex
                If _lastDayDates(i).Date = value.Date Then Return _lastDayCells(i)
                i += 1
            Loop

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Interpolates each edge on its own; a left edge going from 10 to 50 at t = 0.25 gives 10
        ''' + 40 × 0.25 = 20.
        ''' </summary>
        Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            Dim t As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect( _
                fromRect.Left + (toRect.Left - fromRect.Left) * t, _
                fromRect.Top + (toRect.Top - fromRect.Top) * t, _
                fromRect.Right + (toRect.Right - fromRect.Right) * t, _
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * t _
            )
        End Function

        ''' <summary>
        ''' Stops and releases the selection runner and resets motion state before the base class
        ''' disposes.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            StopCalendarSelectionMotion(True)
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Empties all day slots. Date.MinValue marks no date, and an empty SkiaSharp rectangle
        ''' contains no point, so nothing can be hit.
        ''' </summary>
        Private Sub ClearDayTargets()
            Dim i As Integer = 0
            Dim maxIndex As Integer = _lastDayCells.Length - 1
            Do While i <= maxIndex
                _lastDayCells(i) = SKRect.Empty
                _lastDayDates(i) = Date.MinValue
                i += 1
            Loop
        End Sub

        ''' <summary>
        ''' Empties the month and year slots, using zero as the no-value marker, before the selector
        ''' grids refill them.
        ''' </summary>
        Private Sub ClearSelectorTargets()
            Dim monthIndex As Integer = 0
            Dim monthMax As Integer = _lastMonthCells.Length - 1
            Do While monthIndex <= monthMax
                _lastMonthCells(monthIndex) = SKRect.Empty
                _lastMonthValues(monthIndex) = 0
                monthIndex += 1
            Loop

            Dim yearIndex As Integer = 0
            Dim yearMax As Integer = _lastYearCells.Length - 1
            Do While yearIndex <= yearMax
                _lastYearCells(yearIndex) = SKRect.Empty
                _lastYearValues(yearIndex) = 0
                yearIndex += 1
            Loop
        End Sub

        ''' <summary>
        ''' Shrinks every side by the amount and snaps the result; used for the content padding and
        ''' for rings drawn just inside a cell's edge.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return PixelSnap.SnapRectHalf(New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount))
        End Function

    End Class

End Namespace
