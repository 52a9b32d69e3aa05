' Draws a month calendar with a header (previous/next buttons and a month title), an optional
' weekday row and a fixed 6×7 day grid, and turns pointer and keyboard input into selected-date
' and visible-month changes. Render rebuilds the _cells list on every frame, and hit testing, the
' button rectangles and the selection-motion overlay all read the geometry stored by the most
' recent render, so input is resolved against what was last drawn. Every selection change goes
' through SetSelectedDateInternal, which normalizes and clamps the date, moves the visible month
' to it without raising DisplayMonthChanged, starts the selection motion and then raises
' SelectedDateChanged. During that motion a timeline runner moves a progress value from 0 to 1,
' and the overlay draws a fill that slides from the old day's cell to the new one.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports System.Windows.Forms

Namespace Components

''' <summary>
''' Interactive calendar view for choosing a day from a monthly grid.
'''
''' Behaviour model:
'''   SelectedDate
'''     Optional selected day. When null, no cell is selected.
'''
'''   DisplayMonth
'''     Detached visible month. Changing DisplayMonth moves the visible calendar
'''     without changing SelectedDate.
''' </summary>
Public NotInheritable Class DRAVOLIOCalendarView
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type and shared by every instance; it is passed to the card painter
    ''' and the focus policy.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCalendarView))

    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' One entry per visible grid position in row-major order, cleared and refilled by
    ''' DrawWeekdaysAndDays on each render. The hover and pressed indexes below are positions in
    ''' this list, and HitTestCell and ResolveCalendarViewDayRect search it.
    ''' </summary>
    Private ReadOnly _cells As List(Of CalendarDayCell) = New List(Of CalendarDayCell)()

    Private _title As String = "Calendar"
    ''' <summary>
    ''' Set through SetDisplayMonthInternal after construction, so every later value passes through
    ''' NormalizeDisplayMonth.
    ''' </summary>
    Private _displayMonth As DateTime = DRAVOLIOCalendarViewPolicy.FirstOfMonth(DateTime.Today)
    Private _selectedDate As Date? = Nothing
    Private _minimumDate As Date? = Nothing
    Private _maximumDate As Date? = Nothing
    Private _showOutsideDays As Boolean = True

    ''' <summary>
    ''' -1 means no cell. HitTestCell skips disabled cells, so any index stored here points at an
    ''' enabled cell from the last render.
    ''' </summary>
    Private _hoverCellIndex As Integer = -1
    Private _pressedCellIndex As Integer = -1
    Private _hoverPrevious As Boolean
    Private _hoverNext As Boolean
    Private _pressedPrevious As Boolean
    Private _pressedNext As Boolean

    ''' <summary>
    ''' Set by DrawHeader on each render and set to empty when the header is hidden, so Contains
    ''' tests on them fail and the buttons cannot be hovered or pressed.
    ''' </summary>
    Private _previousRect As SKRect = SKRect.Empty
    Private _nextRect As SKRect = SKRect.Empty
    Private _contentRect As SKRect = SKRect.Empty

    Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
    Private _selectionMotionFromDate As Date?
    Private _selectionMotionToDate As Date?
    ''' <summary>
    ''' 1.0 means settled. The runner drives it from 0 to 1 while a selection slide is in progress,
    ''' and LerpRect uses it to place the overlay between the old and new cells.
    ''' </summary>
    Private _selectionMotionProgress As Single = 1.0F
    Private _hasSelectionMotion As Boolean

    Public Event SelectedDateChanged As EventHandler
    Public Event DisplayMonthChanged As EventHandler

    ''' <summary>
    ''' DisplayMonth is applied before SelectedDate. The selected-date setter moves the visible
    ''' month to the selected date, so when both are passed, the month shown comes from
    ''' selectedDate.
    ''' </summary>
    Public Shared Function Create(Optional selectedDate As Date? = Nothing, Optional displayMonth As Date? = Nothing) As DRAVOLIOCalendarView
        Dim instance As DRAVOLIOCalendarView = New DRAVOLIOCalendarView()
        If displayMonth.HasValue Then
            instance.DisplayMonth = displayMonth.Value
        End If
        If selectedDate.HasValue Then
            instance.SelectedDate = selectedDate
        End If
        Return instance
    End Function

    Public Property Title As String
        Get
            Return Me._title
        End Get
        Set(value As String)
            ' Skipping an unchanged title avoids a layout refresh. A different title asks for a
            ' size-affecting layout pass because the header text changes.
            Dim newTitle As String = DRAVOLIOCalendarViewPolicy.NormalizeTitle(value)
            If String.Equals(Me._title, newTitle, StringComparison.Ordinal) Then Return
            Me._title = newTitle
            Me.RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOCalendarView) & "." & NameOf(Title))
            Me.InvalidateVisual()
        End Set
    End Property

    Public Property DisplayMonth As DateTime
        Get
            Return Me._displayMonth
        End Get
        Set(value As DateTime)
            Me.SetDisplayMonthInternal(value, shouldRaiseEvent:=True)
        End Set
    End Property

    Public Property SelectedDate As Date?
        Get
            Return Me._selectedDate
        End Get
        Set(value As Date?)
            Me.SetSelectedDateInternal(value, shouldRaiseEvent:=True)
        End Set
    End Property

    Public Property MinimumDate As Date?
        Get
            Return Me._minimumDate
        End Get
        Set(value As Date?)
            ' Raising the minimum above the current maximum pulls the maximum up to match. For
            ' example, with a maximum of 10 March, setting a minimum of 15 March makes both 15
            ' March. The selected date is then pushed through the clamp again with no event, so a
            ' date that falls outside the new range can change without SelectedDateChanged being
            ' raised.
            Dim normalized As Date? = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(value)
            If NullableDatesEqual(Me._minimumDate, normalized) Then Return
            Me._minimumDate = normalized
            If Me._maximumDate.HasValue AndAlso Me._minimumDate.HasValue AndAlso Me._minimumDate.Value > Me._maximumDate.Value Then
                Me._maximumDate = Me._minimumDate
            End If
            If Me._selectedDate.HasValue Then Me.SetSelectedDateInternal(Me._selectedDate, shouldRaiseEvent:=False)
            Me.InvalidateVisual()
        End Set
    End Property

    Public Property MaximumDate As Date?
        Get
            Return Me._maximumDate
        End Get
        Set(value As Date?)
            ' Mirrors MinimumDate. A maximum below the current minimum pulls the minimum down to
            ' it, and the selection is re-clamped silently.
            Dim normalized As Date? = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(value)
            If NullableDatesEqual(Me._maximumDate, normalized) Then Return
            Me._maximumDate = normalized
            If Me._minimumDate.HasValue AndAlso Me._maximumDate.HasValue AndAlso Me._maximumDate.Value < Me._minimumDate.Value Then
                Me._minimumDate = Me._maximumDate
            End If
            If Me._selectedDate.HasValue Then Me.SetSelectedDateInternal(Me._selectedDate, shouldRaiseEvent:=False)
            Me.InvalidateVisual()
        End Set
    End Property

    Public Property ShowOutsideDays As Boolean
        Get
            Return Me._showOutsideDays
        End Get
        Set(value As Boolean)
            If Me._showOutsideDays = value Then Return
            Me._showOutsideDays = value
            Me.InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Derived each time from _displayMonth. DrawHeader shows it on its own while the title is
    ''' still the default text, and after " · " otherwise.
    ''' </summary>
    Public ReadOnly Property MonthTitle As String
        Get
            Return DRAVOLIOCalendarViewPolicy.BuildMonthTitle(Me._displayMonth)
        End Get
    End Property

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' With no measure context, a default size context from the shared metrics helper is used,
        ' so the layout-participant entry points can be called outside a layout pass.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
    End Function

    Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return Me.GetPreferredLayoutSize(context)
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
    End Function

    Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return Me.GetMinLayoutSize(context)
    End Function

    ''' <summary>
    ''' The measured size does not depend on content: 420×420 desired, 210×210 minimum, and a
    ''' maximum width of 720 with no height limit, plus an 18-pixel inset on each side. The resolver
    ''' combines these with the caller's size intent.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim ctx As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desiredSize As SKSize = New SKSize(420.0F, 420.0F)
        Dim minSize As SKSize = New SKSize(210.0F, 210.0F)
        Dim maxSize As SKSize = New SKSize(720.0F, Single.PositiveInfinity)
        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize, minSize, maxSize, intent, ctx, True, True,
            New DRAVOLIOLayoutInset(18.0F, 18.0F, 18.0F, 18.0F), DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False
        )
    End Function

    Public Function ClearDate() As DRAVOLIOCalendarView
        ' Goes through the internal setter with the event enabled. When nothing is selected
        ' already, the equality check returns early and no event is raised.
        SetSelectedDateInternal(New Date?(), shouldRaiseEvent:=True)
        Return Me
    End Function

    Public Function SelectDate(value As Date) As DRAVOLIOCalendarView
        Me.SelectedDate = New Date?(value)
        Return Me
    End Function

    Public Function MovePreviousMonth() As DRAVOLIOCalendarView
        Me.DisplayMonth = DRAVOLIOCalendarViewPolicy.AddMonthsSafe(Me._displayMonth, -1)
        Return Me
    End Function

    Public Function MoveNextMonth() As DRAVOLIOCalendarView
        Me.DisplayMonth = DRAVOLIOCalendarViewPolicy.AddMonthsSafe(Me._displayMonth, 1)
        Return Me
    End Function

    ''' <summary>
    ''' The visible month moves to today in every case. Today is selected only when it passes the
    ''' range check, so outside the range the view jumps to today's month and leaves the selection
    ''' as it was.
    ''' </summary>
    Public Function MoveToday() As DRAVOLIOCalendarView
        Dim today As DateTime = Date.Today.Date
        Me.DisplayMonth = today
        If DRAVOLIOCalendarViewPolicy.IsDateEnabled(today, Me._minimumDate, Me._maximumDate) Then
            Me.SelectedDate = New Date?(today)
        End If
        Return Me
    End Function

    Public Function WithSelectedDate(value As Date) As DRAVOLIOCalendarView
        Me.SelectedDate = New Date?(value)
        Return Me
    End Function

    ''' <summary>
    ''' Forwards to the DisplayMonth setter, so DisplayMonthChanged is raised when the normalized
    ''' month differs.
    ''' </summary>
    Public Function WithDisplayMonth(value As Date) As DRAVOLIOCalendarView
        Me.DisplayMonth = value
        Return Me
    End Function

    ''' <summary>
    ''' Unlike the two range setters, which pull the other bound to match, an inverted pair here is
    ''' swapped. For example, (20 May, 5 May) becomes a minimum of 5 May and a maximum of 20 May. No
    ''' early return for unchanged bounds, so it always re-clamps the selection and invalidates.
    ''' </summary>
    Public Function WithDateRange(minimumDate As Date?, maximumDate As Date?) As DRAVOLIOCalendarView
        Me._minimumDate = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(minimumDate)
        Me._maximumDate = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(maximumDate)
        If Me._minimumDate.HasValue AndAlso Me._maximumDate.HasValue AndAlso Me._minimumDate.Value > Me._maximumDate.Value Then
            Dim oldMinimumDate As DateTime = Me._minimumDate.Value
            Me._minimumDate = Me._maximumDate
            Me._maximumDate = New Date?(oldMinimumDate)
        End If
        If Me._selectedDate.HasValue Then Me.SetSelectedDateInternal(Me._selectedDate, shouldRaiseEvent:=False)
        Me.InvalidateVisual()
        Return Me
    End Function

    Public Function WithTitle(value As String) As DRAVOLIOCalendarView
        Me.Title = value
        Return Me
    End Function

    Public Function WithOutsideDays(value As Boolean) As DRAVOLIOCalendarView
        Me.ShowOutsideDays = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCalendarView
        Me.SetSize(sizeIntent)
        Return Me
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Bounds of one pixel or less are treated as nothing to draw, both before and after pixel
        ' snapping.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim bounds As SKRect = General.PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        ' The responsive plan, built from the theme, the snapped bounds, the size intent and the
        ' plan's thresholds, decides the padding, whether the header, its title and the weekday
        ' row appear, the label length and all gap, height and radius values used below.
        Dim plan As DRAVOLIOCalendarViewLayoutPlan = DRAVOLIOCalendarViewLayoutPlan.Create(
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, Me.SizeIntent, DRAVOLIOCalendarViewLayoutPlan.Thresholds)
        )

        Me._primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

        ' Stored before the size check. OnMouseDown uses it to decide whether a press that hits
        ' nothing is still taken by this control.
        Me._contentRect = General.PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
        If Me._contentRect.Width <= 1.0F OrElse Me._contentRect.Height <= 1.0F Then Return

        ' The same right-to-left flag is used by header button placement, grid column order and
        ' keyboard arrow direction, so all three flip together.
        Dim isRtl As Boolean = DRAVOLIOCalendarViewPolicy.ResolveRightToLeft()
        DrawHeader(canvas, ctx, Me._contentRect, dpi, isRtl, plan)
        DrawWeekdaysAndDays(canvas, ctx, Me._contentRect, dpi, isRtl, plan)
    End Sub

    Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOCalendarViewLayoutPlan)
        If plan Is Nothing OrElse Not plan.ShowHeader Then
            Me._previousRect = SKRect.Empty
            Me._nextRect = SKRect.Empty
            Return
        End If

        Dim headerHeightPx As Single = plan.HeaderHeightPx
        Dim headerRect As SKRect = New SKRect(content.Left, content.Top, content.Right, content.Top + headerHeightPx)

        ' The button side is the plan's size capped by the header height less 4 dpi, with an 18
        ' dpi floor. At dpi 1 with a plan size of 32: a 40-pixel header gives min(32, max(18, 36))
        ' = 32; a 20-pixel header gives min(32, max(18, 16)) = 18.
        Dim buttonSizePx As Single = Math.Min(plan.NavButtonSizePx, Math.Max(18.0F * dpi, headerRect.Height - 4.0F * dpi))
        Dim buttonTopPx As Single = headerRect.Top + (headerRect.Height - buttonSizePx) * 0.5F
        Dim firstButtonRect As SKRect = New SKRect(headerRect.Left, buttonTopPx, headerRect.Left + buttonSizePx, buttonTopPx + buttonSizePx)
        Dim secondButtonRect As SKRect = New SKRect(headerRect.Right - buttonSizePx, buttonTopPx, headerRect.Right, buttonTopPx + buttonSizePx)

        ' In right-to-left layouts the previous button takes the right-hand slot and next takes
        ' the left. Hit testing reads these fields, so a click follows the drawn position.
        Me._previousRect = If(isRtl, secondButtonRect, firstButtonRect)
        Me._nextRect = If(isRtl, firstButtonRect, secondButtonRect)

        DrawNavButton(canvas, ctx, Me._previousRect, dpi, True, isRtl)
        DrawNavButton(canvas, ctx, Me._nextRect, dpi, False, isRtl)

        If plan.ShowHeaderTitle Then
            ' The title area leaves one button width plus one grid gap free on both sides,
            ' whichever side each button is on.
            Dim titleRect As SKRect = New SKRect(headerRect.Left + buttonSizePx + plan.GridGapPx, headerRect.Top,
                headerRect.Right - buttonSizePx - plan.GridGapPx, headerRect.Bottom)
            ' The default title text is used as a marker: while the title equals it only the month
            ' title is drawn, and any other title is drawn before " · " and the month title.
            Dim headerText As String = If(String.Equals(Me._title, "Calendar", StringComparison.Ordinal), Me.MonthTitle, Me._title & " · " & Me.MonthTitle)
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, headerText, titleRect, dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Secondary,
                DRAVOLIOCalendarViewPolicy.ResolvePrimaryTextColor(ctx),
                Values.TypographyTextPrimitives.TextAlign.Left,
                False, New SKColor(), 0.6F, CByte(18), CByte(0), 0.75F, New SKColor(), New SKColor()
            )
        End If

        ' A thin line under the header in the secondary text colour at low alpha, at least one
        ' pixel wide, drawn whether or not the title is shown.
        Using separatorPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = DRAVOLIOCalendarViewPolicy.ResolveSecondaryTextColor(ctx).WithAlpha(CByte(52))
            }
            canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, separatorPaint)
        End Using
    End Sub

    Private Sub DrawNavButton(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, isPrevious As Boolean, isRtl As Boolean)
        Dim hovered As Boolean = If(isPrevious, Me._hoverPrevious, Me._hoverNext)
        Dim pressed As Boolean = If(isPrevious, Me._pressedPrevious, Me._pressedNext)
        Dim accent As SKColor = DRAVOLIOCalendarViewPolicy.ResolveAccentColor(ctx)
        Dim radiusPx As Single = rect.Height * 0.42F
        ' Fill alpha is 64 when pressed, 36 when only hovered and 0 otherwise. Pressed wins over
        ' hovered, and zero skips the background entirely.
        Dim alpha As Byte = If(pressed, CByte(64), If(hovered, CByte(36), CByte(0)))

        If alpha > 0 Then
            Using fill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(alpha)
                }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, fill)
            End Using
        End If

        ' The chevron points left for previous in left-to-right layouts and for next in
        ' right-to-left ones. This matches the slot swap in DrawHeader, so each arrow points
        ' toward the edge it sits on.
        Dim drawLeft As Boolean = If(isPrevious, Not isRtl, isRtl)
        Dim centerX As Single = rect.MidX
        Dim centerY As Single = rect.MidY
        ' The chevron scales with the button. For a 32-pixel button, halfWidth is 7.04 and the tip
        ' is 0.45 × 7.04 ≈ 3.17 pixels from the centre horizontally, and the arms reach 0.28 × 32
        ' ≈ 8.96 pixels above and below it.
        Dim halfWidth As Single = rect.Width * 0.22F
        Dim halfHeight As Single = rect.Height * 0.28F

        Using path As SKPath = New SKPath()
            If drawLeft Then
                path.MoveTo(centerX + halfWidth * 0.45F, centerY - halfHeight)
                path.LineTo(centerX - halfWidth * 0.45F, centerY)
                path.LineTo(centerX + halfWidth * 0.45F, centerY + halfHeight)
            Else
                path.MoveTo(centerX - halfWidth * 0.45F, centerY - halfHeight)
                path.LineTo(centerX + halfWidth * 0.45F, centerY)
                path.LineTo(centerX - halfWidth * 0.45F, centerY + halfHeight)
            End If

            Using paint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.4F * dpi, 1.0F),
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .Color = DRAVOLIOCalendarViewPolicy.ResolvePrimaryTextColor(ctx)
                }
                canvas.DrawPath(path, paint)
            End Using
        End Using
    End Sub

    Private Sub DrawWeekdaysAndDays(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOCalendarViewLayoutPlan)
        If ctx.Typography Is Nothing Then Return

        ' Cleared before drawing so the list holds only this frame's 42 cells. Everything that
        ' reads _cells after this point sees the new geometry.
        Me._cells.Clear()

        Dim firstDay As DayOfWeek = DRAVOLIOCalendarViewPolicy.ResolveFirstDayOfWeek()
        Dim weekdayLabels() As String = DRAVOLIOCalendarViewPolicy.BuildWeekdayLabels(firstDay)
        Dim visibleDates() As DateTime = DRAVOLIOCalendarViewPolicy.BuildVisibleDates(_displayMonth, firstDay)

        Dim headerBottom As Single = content.Top + plan.HeaderHeightPx
        Dim gridGap As Single = plan.GridGapPx
        Dim weekdayHeightPx As Single = plan.WeekdayHeightPx
        ' When the weekday row is hidden, its height and the gap above it are dropped, and the
        ' grid starts one gap below the header.
        Dim weekdayTop As Single = headerBottom + If(plan.ShowWeekdays, gridGap, 0.0F)
        Dim gridTopPx As Single = If(plan.ShowWeekdays, weekdayTop + weekdayHeightPx + gridGap, headerBottom + gridGap)
        ' The grid keeps a floor height of 42 dpi, so in a very short content area it can run past
        ' the bottom edge instead of collapsing.
        Dim gridHeightPx As Single = Math.Max(42.0F * dpi, content.Bottom - gridTopPx)
        ' Seven columns share the width less six gaps, and six rows share the grid height less
        ' five gaps. For example, a width of 300 with a gap of 6 gives (300 − 36) / 7 ≈ 37.71 per
        ' cell, and a grid of 240 gives (240 − 30) / 6 = 35. Each is floored at 18 dpi.
        Dim cellWidthPx As Single = Math.Max(18.0F * dpi, (content.Width - gridGap * 6.0F) / 7.0F)
        Dim cellHeightPx As Single = Math.Max(18.0F * dpi, (gridHeightPx - gridGap * 5.0F) / 6.0F)
        Dim textPrimary As SKColor = DRAVOLIOCalendarViewPolicy.ResolvePrimaryTextColor(ctx)
        Dim textSecondary As SKColor = DRAVOLIOCalendarViewPolicy.ResolveSecondaryTextColor(ctx)
        Dim disabled As SKColor = DRAVOLIOCalendarViewPolicy.ResolveDisabledTextColor(ctx)

        If plan.ShowWeekdays Then
            For weekColumn As Integer = 0 To 6
                ' In right-to-left layouts logical column 0 is drawn in the rightmost slot (6 −
                ' 0). The label index stays logical, so the first day of the week still lines up
                ' with its dates.
                Dim dataColumn As Integer = If(isRtl, 6 - weekColumn, weekColumn)
                Dim cellLeftPx As Single = content.Left + CSng(dataColumn) * (cellWidthPx + gridGap)
                Dim labelRect As SKRect = New SKRect(cellLeftPx, weekdayTop, cellLeftPx + cellWidthPx, weekdayTop + weekdayHeightPx)
                Dim weekdayLabel As String = weekdayLabels(weekColumn)
                ' Short labels keep only the first character. An empty label is left empty so
                ' Substring is never called on it.
                If plan.UseShortWeekdayLabels AndAlso weekdayLabel.Length > 0 Then weekdayLabel = weekdayLabel.Substring(0, 1)
                Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, weekdayLabel, labelRect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, textSecondary, Values.TypographyTextPrimitives.TextAlign.Center,
                    False, New SKColor(), 0.6F, CByte(18), CByte(0), 0.75F, New SKColor(), New SKColor())
            Next
        End If

        Dim today As DateTime = DateTime.Today.Date
        Dim accentColor As SKColor = DRAVOLIOCalendarViewPolicy.ResolveAccentColor(ctx)

        For rowIndex As Integer = 0 To 5
            For weekColumn As Integer = 0 To 6
                ' visibleDates is read as 6 rows of 7 in row-major order, so it must hold at least
                ' 42 entries for indexes 0 through 41.
                Dim dateIndex As Integer = rowIndex * 7 + weekColumn
                Dim day As DateTime = visibleDates(dateIndex)
                Dim dataColumn As Integer = If(isRtl, 6 - weekColumn, weekColumn)
                Dim cellLeftPx As Single = content.Left + CSng(dataColumn) * (cellWidthPx + gridGap)
                Dim cellTopPx As Single = gridTopPx + CSng(rowIndex) * (cellHeightPx + gridGap)
                Dim cellRect As SKRect = General.PixelSnap.SnapRect(New SKRect(cellLeftPx, cellTopPx, cellLeftPx + cellWidthPx, cellTopPx + cellHeightPx), dpi)
                Dim inMonth As Boolean = day.Month = Me._displayMonth.Month AndAlso day.Year = Me._displayMonth.Year
                ' Hiding outside days only disables them: those cells are still added to _cells
                ' and drawn in the disabled colour, but hover, press and selection ignore them.
                Dim enabled As Boolean = DRAVOLIOCalendarViewPolicy.IsDateEnabled(day, Me._minimumDate, Me._maximumDate) AndAlso (If(Me._showOutsideDays, True, inMonth))
                ' Saturday and Sunday count as the weekend whatever the first day of the week is.
                Dim isWeekend As Boolean = day.DayOfWeek = DayOfWeek.Saturday OrElse day.DayOfWeek = DayOfWeek.Sunday

                Me._cells.Add(New CalendarDayCell(day, cellRect, inMonth, enabled, isWeekend))
                DrawDayCell(canvas, ctx, cellRect, dpi, day, inMonth, enabled, isWeekend, dateIndex, today, textPrimary, textSecondary, disabled, plan)
            Next
        Next

        ' Drawn after the whole grid so the sliding fill sits above every cell.
        ' ResolveCalendarViewDayRect needs the finished _cells list to find both end cells.
        DrawCalendarViewSelectionMotionOverlay(canvas, dpi, accentColor, accentColor, plan.CellRadiusPx)
    End Sub

    Private Sub DrawDayCell(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, value As DateTime, inMonth As Boolean, enabled As Boolean, weekend As Boolean, index As Integer, today As DateTime, textPrimary As SKColor, textSecondary As SKColor, disabled As SKColor, plan As DRAVOLIOCalendarViewLayoutPlan)
        Dim accentColor As SKColor = DRAVOLIOCalendarViewPolicy.ResolveAccentColor(ctx)
        Dim radiusPx As Single = Math.Max(4.0F * dpi, plan.CellRadiusPx)
        Dim selected As Boolean = Me._selectedDate.HasValue AndAlso Me._selectedDate.Value = value
        ' While the slide toward this day is running and its start cell is also in the grid, the
        ' static fill is left out so only the moving overlay shows the selection.
        If selected AndAlso ShouldSuppressCalendarViewSelectionFill(value) Then selected = False
        Dim isToday As Boolean = value = today
        Dim hovered As Boolean = Me._hoverCellIndex = index
        Dim pressed As Boolean = Me._pressedCellIndex = index

        ' Layers are painted in order: weekend tint (only for enabled, in-month, unselected days),
        ' then the selection or hover/press fill, then the ring for today, then the day number. So
        ' the today ring stays visible on a selected cell.
        If enabled AndAlso weekend AndAlso inMonth AndAlso Not selected Then
            Using weekendFill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accentColor.WithAlpha(CByte(15))
                }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, weekendFill)
            End Using
        End If

        If selected Then
            Using selectedFill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accentColor.WithAlpha(CByte(210))
                }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, selectedFill)
            End Using
        ElseIf enabled AndAlso (pressed OrElse hovered) Then
            Using hoverFill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accentColor.WithAlpha(If(pressed, CByte(54), CByte(32)))
                }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, hoverFill)
            End Using
        End If

        If isToday Then
            Using todayStroke As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accentColor.WithAlpha(CByte(180))
                }
                ' The today ring is inset by 1.5 dpi with its corner radius reduced by the same
                ' amount (at least 2 dpi), so it stays inside the cell's rounded shape.
                canvas.DrawRoundRect(Inset(rect, 1.5F * dpi), Math.Max(2.0F * dpi, radiusPx - 1.5F * dpi),
                    Math.Max(2.0F * dpi, radiusPx - 1.5F * dpi), todayStroke)
            End Using
        End If

        Dim textColor As SKColor
        ' The text colour is chosen in priority order: disabled, then selected (near-white on the
        ' accent fill), then in-month primary, then outside days in secondary at alpha 96.
        If Not enabled Then
            textColor = disabled
        ElseIf selected Then
            textColor = SKColors.White.WithAlpha(CByte(232))
        ElseIf inMonth Then
            textColor = textPrimary
        Else
            textColor = textSecondary.WithAlpha(CByte(96))
        End If

        Dim dayText As String = value.Day.ToString(Globalization.CultureInfo.CurrentCulture)
        Values.TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, dayText, rect, dpi, Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textColor, Values.TypographyTextPrimitives.TextAlign.Center,
            False, New SKColor(), 0.6F, CByte(18), CByte(0), 0.75F, New SKColor(), New SKColor())
    End Sub

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        ' Hover is recomputed for both buttons and the grid on every move, and the control
        ' repaints only when one of the three values changes.
        Dim previousHovered As Boolean = Me._previousRect.Contains(ptPx.X, ptPx.Y)
        Dim nextHovered As Boolean = Me._nextRect.Contains(ptPx.X, ptPx.Y)
        Dim cellIndex As Integer = HitTestCell(ptPx)

        If previousHovered = Me._hoverPrevious AndAlso
           nextHovered = Me._hoverNext AndAlso
           cellIndex = Me._hoverCellIndex Then Return

        Me._hoverPrevious = previousHovered
        Me._hoverNext = nextHovered
        Me._hoverCellIndex = cellIndex
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the left button is handled. Other buttons return False so the event is not taken
        ' here.
        If button <> CInt(MouseButtons.Left) Then Return False

        Me._pressedPrevious = Me._previousRect.Contains(ptPx.X, ptPx.Y)
        Me._pressedNext = Me._nextRect.Contains(ptPx.X, ptPx.Y)
        Me._pressedCellIndex = HitTestCell(ptPx)

        ' The press target is remembered here and checked again on release, so a click counts only
        ' when it starts and ends on the same target.
        If Me._pressedPrevious OrElse Me._pressedNext OrElse Me._pressedCellIndex >= 0 Then
            Me.InvalidateVisual()
            Return True
        End If

        ' A press inside the content area that hits no button or enabled cell is still taken, but
        ' nothing is marked as pressed.
        Return Me._contentRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False

        Dim shouldPreviousMonth As Boolean = Me._pressedPrevious
        Dim shouldNextMonth As Boolean = Me._pressedNext
        Dim pressedCellIndex As Integer = Me._pressedCellIndex

        ' Pressed state is cleared before any action runs, so a handler that calls back into this
        ' control sees no pending press.
        Me._pressedPrevious = False
        Me._pressedNext = False
        Me._pressedCellIndex = -1

        If shouldPreviousMonth AndAlso Me._previousRect.Contains(ptPx.X, ptPx.Y) Then
            MovePreviousMonth()
            Me.InvalidateVisual()
            Return True
        End If

        If shouldNextMonth AndAlso Me._nextRect.Contains(ptPx.X, ptPx.Y) Then
            MoveNextMonth()
            Me.InvalidateVisual()
            Return True
        End If

        ' A cell is chosen only when the release lands on the same enabled cell that was pressed.
        ' The bounds check protects against _cells having been rebuilt with fewer entries since
        ' the press.
        If pressedCellIndex >= 0 AndAlso
           pressedCellIndex = HitTestCell(ptPx) AndAlso
           pressedCellIndex < Me._cells.Count Then

            Dim cell As CalendarDayCell = Me._cells(pressedCellIndex)
            If cell.Enabled Then
                Me.SelectedDate = New Date?(cell.Value)
                Me.InvalidateVisual()
                Return True
            End If
        End If

        ' A press that ended off its target is still taken, and the repaint clears the pressed
        ' look.
        If shouldPreviousMonth OrElse shouldNextMonth OrElse pressedCellIndex >= 0 Then
            Me.InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
    End Sub

    ''' <summary>
    ''' Only pressed state is cleared when focus is lost; hover stays until the pointer leaves.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        Me._pressedPrevious = False
        Me._pressedNext = False
        Me._pressedCellIndex = -1
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not Me.Enabled Then Return False

        ' Arrow keys move from the selected date, or from today when nothing is selected. In
        ' right-to-left layouts Left moves forward one day and Right moves back, and Up and Down
        ' move a week.
        Dim reference As DateTime = If(Me._selectedDate.HasValue, Me._selectedDate.Value, Date.Today.Date)
        Dim isRtl As Boolean = DRAVOLIOCalendarViewPolicy.ResolveRightToLeft()

        Select Case keyCode
            Case Keys.Left
                MoveKeyboardSelection(reference.AddDays(If(isRtl, 1, -1)))
                Return True
            Case Keys.Right
                MoveKeyboardSelection(reference.AddDays(If(isRtl, -1, 1)))
                Return True
            Case Keys.Up
                MoveKeyboardSelection(reference.AddDays(-7))
                Return True
            Case Keys.Down
                MoveKeyboardSelection(reference.AddDays(7))
                Return True
            Case Keys.PageUp
                ' Page keys change only the visible month and leave the selection as it is.
                Me.DisplayMonth = DRAVOLIOCalendarViewPolicy.AddMonthsSafe(Me._displayMonth, -1)
                Return True
            Case Keys.PageDown
                Me.DisplayMonth = DRAVOLIOCalendarViewPolicy.AddMonthsSafe(Me._displayMonth, 1)
                Return True
            Case Keys.Home
                MoveToday()
                Return True
            Case Keys.Back, Keys.Delete
                ClearDate()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Me.Visible, Me.Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(
            _contract,
            Me.Visible,
            Me.Enabled,
            False
        )
    End Function

    ''' <summary>
    ''' A linear search over the last rendered cells that skips disabled ones. It returns -1 for
    ''' gaps, disabled days and any point before the first render.
    ''' </summary>
    Private Function HitTestCell(pt As SKPoint) As Integer
        For cellIndex As Integer = 0 To Me._cells.Count - 1
            Dim cell As CalendarDayCell = Me._cells(cellIndex)
            If cell.Enabled AndAlso cell.Rect.Contains(pt.X, pt.Y) Then Return cellIndex
        Next
        Return -1
    End Function

    Private Sub ResetPointerState()
        ' Nothing is repainted when there is no hover or press to clear, which keeps mouse-leave
        ' and month changes from causing extra repaints.
        If Not Me._hoverPrevious AndAlso
           Not Me._hoverNext AndAlso
           Not Me._pressedPrevious AndAlso
           Not Me._pressedNext AndAlso
           Me._hoverCellIndex < 0 AndAlso
           Me._pressedCellIndex < 0 Then Return

        Me._hoverPrevious = False
        Me._hoverNext = False
        Me._pressedPrevious = False
        Me._pressedNext = False
        Me._hoverCellIndex = -1
        Me._pressedCellIndex = -1
        Me.InvalidateVisual()
    End Sub

    Private Sub MoveKeyboardSelection(value As DateTime)
        ' Clamped against the range before use. The visible month is moved first, raising
        ' DisplayMonthChanged, and then the selection is set, raising SelectedDateChanged when the
        ' date differs.
        Dim clamped As DateTime = DRAVOLIOCalendarViewPolicy.ClampToRange(value, Me._minimumDate, Me._maximumDate)
        Me.DisplayMonth = clamped
        Me.SelectedDate = New Date?(clamped)
    End Sub

    Private Sub SetSelectedDateInternal(value As Date?, shouldRaiseEvent As Boolean)
        Dim normalized As Date? = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(value)
        ' A null selection is never clamped, so clearing always works whatever the range.
        If normalized.HasValue Then normalized = New Date?(DRAVOLIOCalendarViewPolicy.ClampToRange(normalized.Value, Me._minimumDate, Me._maximumDate))
        ' When the normalized date equals the current one, nothing is raised, but the visible
        ' month is still moved back to the selected date. So reselecting the current date brings
        ' its month back into view.
        If NullableDatesEqual(Me._selectedDate, normalized) Then
            If normalized.HasValue Then Me.SetDisplayMonthInternal(normalized.Value, shouldRaiseEvent:=False)
            Return
        End If

        Dim previousSelectedDate As Date? = Me._selectedDate
        Me._selectedDate = normalized
        ' The visible month follows the new selection without raising DisplayMonthChanged, even
        ' when the month actually changes.
        If normalized.HasValue Then Me.SetDisplayMonthInternal(normalized.Value, shouldRaiseEvent:=False)
        ' Called with the previous and new values before the repaint, so the first frame already
        ' has the motion state it needs.
        StartCalendarViewSelectionMotion(previousSelectedDate, normalized)
        Me.InvalidateVisual()
        If shouldRaiseEvent Then RaiseSelectedDateChangedSafe()
    End Sub

    Private Sub SetDisplayMonthInternal(value As DateTime, shouldRaiseEvent As Boolean)
        Dim normalized As DateTime = DRAVOLIOCalendarViewPolicy.NormalizeDisplayMonth(value)
        If Me._displayMonth = normalized Then Return
        Me._displayMonth = normalized
        ' Hover and press indexes point at grid positions that now hold other dates, so they are
        ' cleared when the month changes.
        ResetPointerState()
        Me.InvalidateVisual()
        If shouldRaiseEvent Then RaiseDisplayMonthChangedSafe()
    End Sub

    ''' <summary>
    ''' Two nulls are equal, one null is unequal, and two values are compared as full DateTime
    ''' values, time of day included.
    ''' </summary>
    Private Shared Function NullableDatesEqual(left As Date?, right As Date?) As Boolean
        If left.HasValue <> right.HasValue Then Return False
        If Not left.HasValue Then Return True
        Return left.Value = right.Value
    End Function

    ''' <summary>
    ''' Shrinks all four edges by the same amount. An inset of more than half the width or height
    ''' gives an inverted rectangle, which callers reject through their width and height checks.
    ''' </summary>
    Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
        Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
    End Function

    ''' <summary>
    ''' An exception from a subscriber goes to DRAVOLIOExceptionSilencer instead of propagating back into
    ''' the input handler that changed the value.
    ''' </summary>
    Private Sub RaiseSelectedDateChangedSafe()
        Try
            RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOCalendarView) & "." & NameOf(SelectedDateChanged), NameOf(RaiseSelectedDateChangedSafe))
        End Try
    End Sub

    ''' <summary>
    ''' Same handling as the selected-date event, for month changes.
    ''' </summary>
    Private Sub RaiseDisplayMonthChangedSafe()
        Try
            RaiseEvent DisplayMonthChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOCalendarView) & "." & NameOf(DisplayMonthChanged), NameOf(RaiseDisplayMonthChangedSafe))
        End Try
    End Sub

    Private Sub StartCalendarViewSelectionMotion(previousDate As Date?, nextDate As Date?)
        ' Any running slide is stopped without clearing its dates, so the new slide starts from
        ' the newly selected pair.
        StopCalendarViewSelectionMotion(resetState:=False)

        ' No slide happens when either end is null (first selection or clearing) or both dates
        ' fall on the same day. Progress is then set to 1 so nothing draws as if a slide were
        ' running.
        If Not previousDate.HasValue OrElse Not nextDate.HasValue OrElse previousDate.Value.Date = nextDate.Value.Date Then
            Me._hasSelectionMotion = False
            Me._selectionMotionProgress = 1.0F
            Return
        End If

        Me._selectionMotionFromDate = New Date?(previousDate.Value.Date)
        Me._selectionMotionToDate = New Date?(nextDate.Value.Date)
        Me._selectionMotionProgress = 0.0F
        Me._hasSelectionMotion = True

        Dim transitionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.SelectionMove,
            0.0F,
            1.0F
        )

        ' When the motion system chooses not to animate, the completion callback runs at once and
        ' resets the state, so the static selection fill returns on the next paint.
        If Not transitionPlan.ShouldAnimate Then
            CompleteCalendarViewSelectionMotionFrame(Nothing)
            Return
        End If

        ' The runner receives three callbacks: a repaint request, a frame handler that stores the
        ' progress, and a completion handler that tears the slide down.
        Me._selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            "DRAVOLIOCalendarView.Selection",
            transitionPlan,
            AddressOf Me.InvalidateVisual,
            AddressOf Me.ApplyCalendarViewSelectionMotionFrame,
            AddressOf Me.CompleteCalendarViewSelectionMotionFrame,
            Nothing
        )
        Me._selectionMotionRunner.Start()
        Me.InvalidateVisual()
    End Sub

    Private Sub ApplyCalendarViewSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        ' Progress is clamped to the motion range before it is stored, so LerpRect never
        ' overshoots either end cell.
        Me._selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        Me._hasSelectionMotion = True
        Me.InvalidateVisual()
    End Sub

    Private Sub CompleteCalendarViewSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        StopCalendarViewSelectionMotion(resetState:=True)
        Me.InvalidateVisual()
    End Sub

    Private Sub StopCalendarViewSelectionMotion(resetState As Boolean)
        If Me._selectionMotionRunner IsNot Nothing Then
            Me._selectionMotionRunner.Dispose()
            Me._selectionMotionRunner = Nothing
        End If

        ' With resetState False, only the runner is disposed, which lets a new slide reuse the
        ' fields; True also returns the fields to the settled state.
        If resetState Then
            Me._selectionMotionFromDate = Nothing
            Me._selectionMotionToDate = Nothing
            Me._selectionMotionProgress = 1.0F
            Me._hasSelectionMotion = False
        End If
    End Sub

    Private Function ShouldSuppressCalendarViewSelectionFill(value As Date) As Boolean
        ' Suppression applies only to the slide's destination day, and only while a slide with a
        ' known start date is running.
        If Not (Me._hasSelectionMotion AndAlso
                Me._selectionMotionToDate.HasValue AndAlso
                Me._selectionMotionToDate.Value.Date = value.Date AndAlso
                Me._selectionMotionFromDate.HasValue) Then Return False
        ' The overlay is drawn only when the start date is in the visible grid as well.
        Dim fromDate As DateTime = Me._selectionMotionFromDate.Value.Date
        Dim visibleDates() As DateTime = DRAVOLIOCalendarViewPolicy.BuildVisibleDates(Me._displayMonth, DRAVOLIOCalendarViewPolicy.ResolveFirstDayOfWeek())
        ' The loop is bounded at 41 because the grid has 42 positions. When the start date is not
        ' visible (for example after moving to another month), False keeps the normal fill,
        ' because the overlay will not find a start cell either.
        For dateIndex As Integer = 0 To Math.Min(41, visibleDates.Length - 1)
            If visibleDates(dateIndex).Date = fromDate Then Return True
        Next
        Return False
    End Function

    Private Sub DrawCalendarViewSelectionMotionOverlay(canvas As SKCanvas, dpi As Single, fillColor As SKColor, borderColor As SKColor, radiusPx As Single)
        If canvas Is Nothing OrElse Not Me._hasSelectionMotion OrElse
           Not Me._selectionMotionFromDate.HasValue OrElse
           Not Me._selectionMotionToDate.HasValue Then Return

        Dim fromRect As SKRect = ResolveCalendarViewDayRect(Me._selectionMotionFromDate.Value.Date)
        Dim toRect As SKRect = ResolveCalendarViewDayRect(Me._selectionMotionToDate.Value.Date)

        ' Either date missing from the current grid gives an empty rectangle, and the overlay is
        ' skipped for that frame.
        If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse
           toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then Return

        Dim rect As SKRect = PixelSnap.SnapRectHalf(LerpRect(fromRect, toRect, DRAVOLIOMotionSystem.ClampProgress(Me._selectionMotionProgress)))
        Dim radius As Single = Math.Max(4.0F * dpi, radiusPx)

        Using movingFill As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor.WithAlpha(CByte(210)),
                .BlendMode = SKBlendMode.SrcOver
            }
            canvas.DrawRoundRect(rect, radius, radius, movingFill)
        End Using

        Using movingStroke As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = borderColor.WithAlpha(CByte(180))
            }
            ' The border is inset by 1 dpi with a radius reduced by the same amount (at least 2
            ' dpi), so it stays inside the moving fill.
            canvas.DrawRoundRect(Inset(rect, 1.0F * dpi), Math.Max(2.0F * dpi, radius - 1.0F * dpi),
                Math.Max(2.0F * dpi, radius - 1.0F * dpi), movingStroke)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the rectangle from the last rendered frame. SKRect.Empty means the date is not on
    ''' the visible grid.
    ''' </summary>
    Private Function ResolveCalendarViewDayRect(value As DateTime) As SKRect
        For cellIndex As Integer = 0 To Me._cells.Count - 1
            Dim cell As CalendarDayCell = Me._cells(cellIndex)
            If cell.Value.Date = value.Date Then Return cell.Rect
        Next

        Return SKRect.Empty
    End Function

    ''' <summary>
    ''' Each edge moves on its own straight line. For example, a left edge going from 10 to 60 at
    ''' progress 0.25 is at 10 + 50 × 0.25 = 22.5.
    ''' </summary>
    Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
        Dim p As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
        Return New SKRect(
            fromRect.Left + (toRect.Left - fromRect.Left) * p,
            fromRect.Top + (toRect.Top - fromRect.Top) * p,
            fromRect.Right + (toRect.Right - fromRect.Right) * p,
            fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * p)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The runner is disposed before the base dispose so it cannot call back into a disposed
        ' control.
        StopCalendarViewSelectionMotion(resetState:=True)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' A snapshot of one grid position from the last render: its date, its pixel rectangle, and its
    ''' month, enabled and weekend flags as computed in DrawWeekdaysAndDays.
    ''' </summary>
    Private Structure CalendarDayCell
        Friend Value As DateTime
        Friend Rect As SKRect
        Friend InDisplayMonth As Boolean
        Friend Enabled As Boolean
        Friend Weekend As Boolean

        Friend Sub New(value As DateTime, rect As SKRect, inDisplayMonth As Boolean, enabled As Boolean, weekend As Boolean)
            Me.Value = value
            Me.Rect = rect
            Me.InDisplayMonth = inDisplayMonth
            Me.Enabled = enabled
            Me.Weekend = weekend
        End Sub
    End Structure
End Class

End Namespace
