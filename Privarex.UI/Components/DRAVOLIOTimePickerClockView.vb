' Implements a time chooser panel drawn with SkiaSharp. It keeps a working time and draws, from
' top to bottom, a header, a large time display, hour and minute stepper columns, and a footer of
' Now, Clear and Done buttons. The final choice goes out through the callback passed to the
' constructor: a TimeSpan, or Nothing to clear. Render records each clickable rectangle in a
' field, and the mouse handlers hit-test against those saved rectangles, so input follows whatever
' the last completed paint drew. Changes come from the steppers, arrow keys, Now, or a small
' manual-edit state machine over a four-digit buffer. Every change that moves the time starts a
' fading pulse on the display.
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Takes part in layout through fixed intrinsic sizes rather than measured content, so the
    ''' preferred and minimum layout sizes do not depend on the current time or on the clock format.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimePickerClockView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by all instances. Render asserts that it is
        ''' consumable before drawing, then passes it to the shadow and acrylic surface painters.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTimePickerClockView))

        ''' <summary>
        ''' Names each interactive region. None means the point is outside every recorded rectangle.
        ''' If rectangles overlap, the order of checks in HitTestTarget decides which part wins, not
        ''' the order of this enum.
        ''' </summary>
        Private Enum HitPart
            None
            HourDown
            HourUp
            MinuteDown
            MinuteUp
            NowAction
            ClearAction
            ConfirmAction
            DisplayEditor
        End Enum

        ''' <summary>
        ''' Because None is the enum's zero value, a default HitTarget (assigning Nothing) has Part
        ''' = None. The mouse-leave, cancel and mouse-up handlers rely on this to clear hover and
        ''' press state.
        ''' </summary>
        Private Structure HitTarget
            Friend Part As HitPart
        End Structure

        Private ReadOnly _owner As DRAVOLIOTimePicker
        ''' <summary>
        ''' Receives the working time on Done, Enter, Space or an auto-completed four-digit entry,
        ''' and receives Nothing on Clear, Backspace or Delete. Each call uses ?.Invoke, so a
        ''' missing callback is ignored.
        ''' </summary>
        Private ReadOnly _onTimeSelected As Action(Of TimeSpan?)
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' The candidate time shown in the display and the steppers. Steppers and Now change it
        ''' without reporting; it reaches the callback only through a confirm path.
        ''' </summary>
        Private _workingTime As TimeSpan
        ''' <summary>
        ''' Optional lower bound, normalized to the minute step in the constructor. Nothing leaves
        ''' that side unbounded.
        ''' </summary>
        Private _minimumTime As TimeSpan?
        ''' <summary>
        ''' Optional upper bound, normalized the same way as the lower bound.
        ''' </summary>
        Private _maximumTime As TimeSpan?
        Private _minuteStep As Integer
        Private _clockFormat As DRAVOLIOTimePickerClockFormat
        ''' <summary>
        ''' Drives the hover fill of the display and the buttons. OnMouseMove replaces it only when
        ''' the hit part changes.
        ''' </summary>
        Private _hoverTarget As HitTarget
        ''' <summary>
        ''' Set on a left mouse-down and compared with the part under the pointer at mouse-up, so a
        ''' click needs press and release over the same part.
        ''' </summary>
        Private _pressedTarget As HitTarget
        ''' <summary>
        ''' True while typed digits are being collected. While set, the display shows the buffer
        ''' instead of the working time, and non-digit keys go to HandleManualEditKey.
        ''' </summary>
        Private _isEditingTime As Boolean
        ''' <summary>
        ''' Holds zero to four typed digits. Hours are the first two and minutes the rest, as laid
        ''' out by ResolveManualEditDisplayText.
        ''' </summary>
        Private _editBuffer As String = String.Empty
        ''' <summary>
        ''' Set right after BeginManualEdit prefills the buffer, so the next digit or Backspace
        ''' replaces the whole buffer instead of extending it.
        ''' </summary>
        Private _editSelectAll As Boolean
        ''' <summary>
        ''' The last drawn display rectangle, used only for hit testing.
        ''' </summary>
        Private _lastDisplayRect As SKRect
        ''' <summary>
        ''' Stepper and footer rectangles saved by the last paint. A section that could not be drawn
        ''' stores SKRect.Empty, which has no area, so no point falls in it.
        ''' </summary>
        Private _lastHourDownRect As SKRect
        Private _lastHourUpRect As SKRect
        Private _lastMinuteDownRect As SKRect
        Private _lastMinuteUpRect As SKRect
        Private _lastNowRect As SKRect
        Private _lastClearRect As SKRect
        Private _lastConfirmRect As SKRect
        Private _lastLayoutPlan As DRAVOLIOTimePickerClockLayoutPlan
        ''' <summary>
        ''' The runner for the pulse after a value change. It is disposed and replaced whenever a
        ''' new change starts.
        ''' </summary>
        Private _timeValueMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Pulse progress from 0 to 1. The value 1 means idle, and DrawTimeValueMotionPulse draws
        ''' nothing at 1.
        ''' </summary>
        Private _timeValueMotionProgress As Single = 1.0F
        ''' <summary>
        ''' Gates drawing of the pulse. It is cleared only when a motion completes or is stopped
        ''' with reset.
        ''' </summary>
        Private _hasTimeValueMotion As Boolean

        ''' <summary>
        ''' Order matters here. The minute step is normalized first because the bounds and the time
        ''' are normalized with it. The bounds must be set before ClampToRange runs, since it reads
        ''' them when producing the initial working time.
        ''' </summary>
        Friend Sub New(
            owner As DRAVOLIOTimePicker,
            selectedTime As TimeSpan,
            minimumTime As TimeSpan?,
            maximumTime As TimeSpan?,
            minuteStep As Integer,
            onTimeSelected As Action(Of TimeSpan?))
            _owner = owner
            _minuteStep = DRAVOLIOTimePicker.NormalizeMinuteStep(minuteStep)
            _minimumTime = DRAVOLIOTimePicker.NormalizeNullableTime(minimumTime, _minuteStep)
            _maximumTime = DRAVOLIOTimePicker.NormalizeNullableTime(maximumTime, _minuteStep)
            _clockFormat = DRAVOLIOTimePickerClockFormatPolicy.Resolve(CultureInfo.CurrentCulture)
            _workingTime = ClampToRange(DRAVOLIOTimePicker.NormalizeTime(selectedTime, _minuteStep))
            _onTimeSelected = onTimeSelected
        End Sub

        ''' <summary>
        ''' Uses the same intrinsic measurement as GetMinLayoutSize and returns its desired size.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Uses the same intrinsic measurement and returns its minimum size, so only the width
        ''' differs from the preferred result.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Sizes are fixed constants: 292 by 254 desired and 248 by 254 minimum, so only width may
        ''' shrink. The maximum is unbounded in both directions. The resolver also gets a uniform
        ''' 12-unit inset and the shared input overflow inset.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize = New SKSize(292.0F, 254.0F)
            Dim minimumSize = New SKSize(248.0F, 254.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                False,
                False,
                New DRAVOLIOLayoutInset(12.0F, 12.0F, 12.0F, 12.0F),
                DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' A missing layout context falls back to the default size context from EnsureContext, so
        ''' measuring never fails for lack of one.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Lays out four stacked sections inside the padded content area, separated by InnerGapPx.
        ''' The steppers are cut off at the content bottom, and the footer takes whatever height
        ''' remains. Each early return skips every later section, so the saved hit rectangles keep
        ''' their values from the previous paint. For example, with content top 20, header 30, gap 8
        ''' and display 50, the display spans 58 to 108 and the steppers start at 116.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse
               pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _contract.AssertConsumable()
            ' Shadow and surface drawing use this sanitized device DPI. The sections below use the
            ' plan's MetricDpi instead.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing Then
                Return
            End If

            Dim surfaceTheme As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(theme).Surface
            If surfaceTheme Is Nothing Then
                Return
            End If

            ' Bounds are snapped once here, and every rectangle derived from them is snapped again
            ' where it is drawn.
            Dim bounds = PixelSnap.SnapRectHalf(pixelBounds)
            Dim plan = DRAVOLIOTimePickerClockLayoutPlan.Create(ctx, bounds, SizeIntent)
            _lastLayoutPlan = plan
            Dim metricDpi = plan.MetricDpi
            _shadowPainter.DrawLayeredShadow(canvas, bounds, _contract, dpi, surfaceTheme)
            _primitives.DrawAcrylicSurface(canvas, ctx, bounds, dpi, _contract)

            ' Everything below works in this padded rectangle. If padding leaves no usable area,
            ' nothing interactive is drawn or re-recorded.
            Dim content = Inset(bounds, plan.OuterPadPx)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                Return
            End If
            Dim textTheme = ctx.TextColorTheme
            Dim brandTheme = ctx.BrandTheme
            Dim neutralTheme = ctx.NeutralTheme
            ' Each theme part may be missing. Fixed Skia colors stand in so that drawing still
            ' completes.
            Dim primaryText = If(textTheme Is Nothing, SKColors.Black, textTheme.PrimaryText)
            Dim secondaryText = If(textTheme Is Nothing, SKColors.DimGray, textTheme.SecondaryText)
            Dim mutedText = If(textTheme Is Nothing, SKColors.Gray, textTheme.MutedText)
            Dim brandPrimary = If(brandTheme Is Nothing, SKColors.DodgerBlue, brandTheme.BrandPrimary)
            Dim onBrand = If(textTheme Is Nothing, SKColors.White, textTheme.OnBrandPrimaryText)
            Dim border = If(neutralTheme Is Nothing, SKColors.Gray.WithAlpha(75), neutralTheme.BorderSubtle)

            Dim header = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            DrawHeader(canvas, ctx, header, metricDpi, plan, primaryText, mutedText, border)

            Dim displayTop = header.Bottom + plan.InnerGapPx
            Dim display = New SKRect(content.Left, displayTop, content.Right, displayTop + plan.DisplayHeightPx)
            DrawDisplay(canvas, ctx, display, metricDpi, primaryText, mutedText, brandPrimary, border)

            Dim steppersTop = display.Bottom + plan.InnerGapPx
            ' The bottom is clamped to the content edge, so a tall plan cannot push the steppers
            ' outside the panel. The footer may then get zero or negative height, and DrawFooter
            ' handles that case.
            Dim steppers = New SKRect(content.Left, steppersTop, content.Right, Math.Min(steppersTop + plan.StepperHeightPx, content.Bottom))
            DrawSteppers(canvas, ctx, steppers, metricDpi, plan, primaryText, secondaryText, brandPrimary)

            Dim footerTop = steppers.Bottom + plan.InnerGapPx
            ' Spans from below the steppers to the content bottom. DrawFooter aligns its buttons
            ' to this bottom edge, so extra height shows as space above them.
            Dim footer = New SKRect(content.Left, footerTop, content.Right, content.Bottom)
            DrawFooter(canvas, ctx, footer, metricDpi, plan, secondaryText, mutedText, brandPrimary, onBrand)
        End Sub

        ''' <summary>
        ''' Draws the title on the left and, when the plan allows, the step size on the right of the
        ''' same rectangle, then a faint rule along the header's bottom edge. The rule's stroke
        ''' width is at least one pixel at any DPI.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, header As SKRect, dpi As Single, plan As DRAVOLIOTimePickerClockLayoutPlan, primaryText As SKColor, mutedText As SKColor, border As SKColor)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Select time", header, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, primaryText, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

            If plan.ShowHeaderMeta Then
                ' Formatted with the current culture. For example, a step of 15 gives "15 min
                ' step".
                Dim meta = String.Format(CultureInfo.CurrentCulture, "{0} min step", _minuteStep)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, meta, header, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, mutedText, TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If

            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                paint.Color = border.WithAlpha(90)
                canvas.DrawLine(header.Left, header.Bottom, header.Right, header.Bottom, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Saves the snapped rectangle for hit testing and paints a base fill, which is stronger
        ''' while editing (alpha 34 against 24). It then paints at most one overlay, a border, the
        ''' value pulse, the text and, while editing, a caret.
        ''' </summary>
        Private Sub DrawDisplay(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            display As SKRect,
            dpi As Single,
            primaryText As SKColor,
            mutedText As SKColor,
            brandPrimary As SKColor,
            border As SKColor)
            display = PixelSnap.SnapRectHalf(display)
            _lastDisplayRect = display
            ' The corner radius is the larger of 8 dp and 28% of the height. For example, at dpi 1
            ' and height 50 it is max(8, 14) = 14.
            Dim radius = Math.Max(8.0F * dpi, display.Height * 0.28F)
            Dim hovered = IsSameHit(_hoverTarget, HitPart.DisplayEditor)
            Dim pressed = IsSameHit(_pressedTarget, HitPart.DisplayEditor)
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Fill
                paint.Color = brandPrimary.WithAlpha(If(_isEditingTime, CByte(34), CByte(24)))
                canvas.DrawRoundRect(display, radius, radius, paint)
                ' The select-all highlight, inset by 5 dp, takes precedence over the pressed and
                ' hovered fills, so a display being edited never shows the plain hover state.
                If _isEditingTime AndAlso _editSelectAll Then
                    Dim selectionRect = Inset(display, 5.0F * dpi)
                    paint.Color = brandPrimary.WithAlpha(34)
                    canvas.DrawRoundRect(selectionRect, Math.Max(5.0F * dpi, selectionRect.Height * 0.24F), Math.Max(5.0F * dpi, selectionRect.Height * 0.24F), paint)
                ElseIf pressed Then
                    paint.Color = brandPrimary.WithAlpha(54)
                    canvas.DrawRoundRect(display, radius, radius, paint)
                ElseIf hovered Then
                    paint.Color = brandPrimary.WithAlpha(34)
                    canvas.DrawRoundRect(display, radius, radius, paint)
                End If

                paint.Style = SKPaintStyle.Stroke
                ' While editing, the border becomes thicker (1.35 dp) and takes the brand color,
                ' marking that keystrokes go into the buffer.
                paint.StrokeWidth = Math.Max(1.0F, If(_isEditingTime, 1.35F, 1.0F) * dpi)
                paint.Color = If(_isEditingTime, brandPrimary.WithAlpha(185), border.WithAlpha(120))
                canvas.DrawRoundRect(display, radius, radius, paint)
            End Using

            ' Drawn after the fills and the border but before the text, so the fading pulse never
            ' covers the digits.
            DrawTimeValueMotionPulse(canvas, display, radius, dpi, brandPrimary)

            Dim valueRect = New SKRect(display.Left + 12.0F * dpi, display.Top, display.Right - 12.0F * dpi, display.Bottom)
            ' While editing, the buffer is shown in place of the formatted time. An empty buffer
            ' shows the policy's placeholder in the muted color.
            Dim valueText = If(_isEditingTime, ResolveManualEditDisplayText(), DRAVOLIOTimePicker.FormatTime(_workingTime))
            Dim valueColor = If(_isEditingTime AndAlso _editBuffer.Length = 0, mutedText, primaryText)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, valueText, valueRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, valueColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            If _isEditingTime Then
                DrawManualEditCaret(canvas, valueRect, dpi, primaryText)
            End If
        End Sub

        ''' <summary>
        ''' Places the caret a fixed 32 dp right of the row's center rather than measuring the text,
        ''' so it does not move with the number of typed digits. Its height is the larger of 12 dp
        ''' and 42% of the row.
        ''' </summary>
        Private Shared Sub DrawManualEditCaret(canvas As SKCanvas, valueRect As SKRect, dpi As Single, color As SKColor)
            Dim caretHeight = Math.Max(12.0F * dpi, valueRect.Height * 0.42F)
            Dim caretX = valueRect.MidX + (32.0F * dpi)
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                paint.Color = color.WithAlpha(150)
                canvas.DrawLine(caretX, valueRect.MidY - caretHeight * 0.5F, caretX, valueRect.MidY + caretHeight * 0.5F, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Splits the area into equal hour and minute columns. The gap is capped at 18% of the
        ''' width: with width 240 and ColumnGapPx 16, gap = min(16, 43.2) = 16 and each column is
        ''' (240 − 16) / 2 = 112. When the columns are too small, all four stepper rectangles are
        ''' cleared so stale ones cannot be clicked.
        ''' </summary>
        Private Sub DrawSteppers(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, controls As SKRect, dpi As Single, plan As DRAVOLIOTimePickerClockLayoutPlan, primaryText As SKColor, secondaryText As SKColor, brandPrimary As SKColor)
            Dim columnGap = Math.Min(plan.ColumnGapPx, Math.Max(0.0F, controls.Width * 0.18F))
            Dim columnWidth = (controls.Width - columnGap) * 0.5F
            If columnWidth <= 1.0F OrElse controls.Height <= 1.0F Then
                _lastHourUpRect = SKRect.Empty
                _lastHourDownRect = SKRect.Empty
                _lastMinuteUpRect = SKRect.Empty
                _lastMinuteDownRect = SKRect.Empty
                Return
            End If

            Dim hourColumn = New SKRect(controls.Left, controls.Top, controls.Left + columnWidth, controls.Bottom)
            Dim minuteColumn = New SKRect(hourColumn.Right + columnGap, controls.Top, controls.Right, controls.Bottom)
            ' The hour caption and digits come from the clock-format policy, so they follow the
            ' culture resolved in the constructor. Minutes always show two digits.
            DrawStepperColumn(canvas, ctx, hourColumn, dpi, plan, DRAVOLIOTimePickerClockFormatPolicy.FormatHourLabel(_workingTime, _clockFormat), DRAVOLIOTimePickerClockFormatPolicy.FormatHourDigits(_workingTime, _clockFormat), HitPart.HourDown, HitPart.HourUp, primaryText, secondaryText, brandPrimary)
            DrawStepperColumn(canvas, ctx, minuteColumn, dpi, plan, "Minute", _workingTime.Minutes.ToString("00", CultureInfo.CurrentCulture), HitPart.MinuteDown, HitPart.MinuteUp, primaryText, secondaryText, brandPrimary)
        End Sub

        ''' <summary>
        ''' Stacks the + button at the top and the − button at the bottom. The space between them,
        ''' less a gap on each side, holds a caption strip and then the number. For example, with
        ''' column height 150, button height 32 and gap 6: up is 0–32, value is 38–112 and down is
        ''' 118–150. If any piece is degenerate, only this column's saved rectangles are cleared.
        ''' </summary>
        Private Sub DrawStepperColumn(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            column As SKRect,
            dpi As Single,
            plan As DRAVOLIOTimePickerClockLayoutPlan,
            label As String,
            value As String,
            downPart As HitPart,
            upPart As HitPart,
            primaryText As SKColor,
            secondaryText As SKColor,
            brandPrimary As SKColor)
            Dim buttonHeight = plan.StepperButtonHeightPx
            Dim labelHeight = plan.StepperLabelHeightPx
            Dim gap = plan.StepperGapPx
            Dim upRect = PixelSnap.SnapRectHalf(New SKRect(column.Left, column.Top, column.Right, column.Top + buttonHeight))
            Dim valueRect = PixelSnap.SnapRectHalf(New SKRect(column.Left, upRect.Bottom + gap, column.Right, column.Bottom - buttonHeight - gap))
            Dim downRect = PixelSnap.SnapRectHalf(New SKRect(column.Left, column.Bottom - buttonHeight, column.Right, column.Bottom))
            Dim labelRect = New SKRect(valueRect.Left, valueRect.Top, valueRect.Right, valueRect.Top + labelHeight)
            Dim numberRect = New SKRect(valueRect.Left, labelRect.Bottom, valueRect.Right, valueRect.Bottom)
            If upRect.Width <= 1.0F OrElse upRect.Height <= 1.0F OrElse
               downRect.Width <= 1.0F OrElse downRect.Height <= 1.0F OrElse
               valueRect.Width <= 1.0F OrElse valueRect.Height <= 1.0F Then
                ' upPart tells which column this is. Any value other than HourUp is treated as the
                ' minute column.
                If upPart = HitPart.HourUp Then
                    _lastHourUpRect = SKRect.Empty
                    _lastHourDownRect = SKRect.Empty
                Else
                    _lastMinuteUpRect = SKRect.Empty
                    _lastMinuteDownRect = SKRect.Empty
                End If
                Return
            End If

            ' Saves the column's button rectangles before drawing them, so hit testing matches
            ' what this paint shows.
            If upPart = HitPart.HourUp Then
                _lastHourUpRect = upRect
                _lastHourDownRect = downRect
            Else
                _lastMinuteUpRect = upRect
                _lastMinuteDownRect = downRect
            End If

            DrawActionButton(canvas, ctx, upRect, dpi, "+", upPart, primaryText, brandPrimary, False)
            DrawActionButton(canvas, ctx, downRect, dpi, "−", downPart, primaryText, brandPrimary, False)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, label, labelRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, secondaryText, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, value, numberRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, primaryText, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Caps the gap at 12% of the width and the button height at the footer height, and aligns
        ''' the buttons to the footer bottom. With secondary actions shown, Now and Clear each get
        ''' max(58 dp, 24% of the width minus two gaps), and Done takes the rest. For example, at
        ''' width 260, gap 8 and dpi 1: (260 − 16) × 0.24 = 58.56 each, leaving Done 260 − 117.12 −
        ''' 16 = 126.88.
        ''' </summary>
        Private Sub DrawFooter(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, footer As SKRect, dpi As Single, plan As DRAVOLIOTimePickerClockLayoutPlan, secondaryText As SKColor, mutedText As SKColor, brandPrimary As SKColor, onBrand As SKColor)
            Dim gap = Math.Min(plan.FooterGapPx, Math.Max(0.0F, footer.Width * 0.12F))
            Dim buttonHeight = Math.Min(plan.FooterButtonHeightPx, footer.Height)
            Dim top = footer.Bottom - buttonHeight
            ' The guard runs after the sizes are computed. All three footer rectangles are cleared
            ' together, so none of the buttons can be hit.
            If footer.Width <= 1.0F OrElse buttonHeight <= 1.0F Then
                _lastNowRect = SKRect.Empty
                _lastClearRect = SKRect.Empty
                _lastConfirmRect = SKRect.Empty
                Return
            End If

            If plan.ShowFooterSecondary Then
                Dim secondaryWidth = Math.Max(58.0F * dpi, (footer.Width - (gap * 2.0F)) * 0.24F)
                Dim confirmWidth = footer.Width - (secondaryWidth * 2.0F) - (gap * 2.0F)
                _lastNowRect = PixelSnap.SnapRectHalf(New SKRect(footer.Left, top, footer.Left + secondaryWidth, footer.Bottom))
                _lastClearRect = PixelSnap.SnapRectHalf(New SKRect(_lastNowRect.Right + gap, top, _lastNowRect.Right + gap + secondaryWidth, footer.Bottom))
                _lastConfirmRect = PixelSnap.SnapRectHalf(New SKRect(_lastClearRect.Right + gap, top, _lastClearRect.Right + gap + confirmWidth, footer.Bottom))
                DrawActionButton(canvas, ctx, _lastNowRect, dpi, "Now", HitPart.NowAction, secondaryText, brandPrimary, False)
                DrawActionButton(canvas, ctx, _lastClearRect, dpi, "Clear", HitPart.ClearAction, mutedText, brandPrimary, False)
            Else
                _lastNowRect = SKRect.Empty
                _lastClearRect = SKRect.Empty
                _lastConfirmRect = PixelSnap.SnapRectHalf(New SKRect(footer.Left, top, footer.Right, footer.Bottom))
            End If

            ' Done is always drawn filled with the on-brand text color, whichever layout branch
            ' ran.
            DrawActionButton(canvas, ctx, _lastConfirmRect, dpi, "Done", HitPart.ConfirmAction, onBrand, brandPrimary, True)
        End Sub

        ''' <summary>
        ''' Filled buttons always get a brand fill, slightly stronger when pressed, and ignore
        ''' hover. Unfilled buttons get a fill only when pressed (alpha 54) or hovered (alpha 34).
        ''' The radius is the larger of 5 dp and 32% of the height.
        ''' </summary>
        Private Sub DrawActionButton(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, text As String, part As HitPart, textColor As SKColor, brandPrimary As SKColor, filled As Boolean)
            Dim hovered = IsSameHit(_hoverTarget, part)
            Dim pressed = IsSameHit(_pressedTarget, part)
            Dim radius = Math.Max(5.0F * dpi, rect.Height * 0.32F)
            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Fill
                If filled Then
                    paint.Color = If(pressed, brandPrimary.WithAlpha(240), brandPrimary.WithAlpha(220))
                    canvas.DrawRoundRect(rect, radius, radius, paint)
                ElseIf pressed Then
                    paint.Color = brandPrimary.WithAlpha(54)
                    canvas.DrawRoundRect(rect, radius, radius, paint)
                ElseIf hovered Then
                    paint.Color = brandPrimary.WithAlpha(34)
                    canvas.DrawRoundRect(rect, radius, radius, paint)
                End If
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Repaints only when the part under the pointer changes, not on every move inside the same
        ''' part.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hit = HitTestTarget(ptPx)
            If Not SameHit(_hoverTarget, hit) Then
                _hoverTarget = hit
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only the left button counts. Focus is requested so that later keys reach OnKeyDown. The
        ''' result reports whether the press landed on a part.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            RequestFocus()
            _pressedTarget = HitTestTarget(ptPx)
            InvalidateVisual()
            Return _pressedTarget.Part <> HitPart.None
        End Function

        ''' <summary>
        ''' Activates only when press and release hit the same part. A press and a release both
        ''' outside every part also match, as None, and Activate has no case for None. The press is
        ''' cleared before Activate, so the repaint shows no pressed state.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            Dim pressed = _pressedTarget
            _pressedTarget = Nothing
            Dim released = HitTestTarget(ptPx)
            If SameHit(pressed, released) Then Activate(released.Part)
            InvalidateVisual()
            Return pressed.Part <> HitPart.None
        End Function

        ''' <summary>
        ''' Dropping the pending press here means that returning and releasing over a part cannot
        ''' activate it.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            _hoverTarget = Nothing
            _pressedTarget = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Same reset as mouse-leave, used when the pointer sequence is cancelled.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            _hoverTarget = Nothing
            _pressedTarget = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Digits are checked first, so typing a digit always starts or continues manual entry,
        ''' even from the idle state. While editing, every other key goes to HandleManualEditKey,
        ''' which leaves arrow keys unhandled. When idle, arrows step (Left and Right by the minute
        ''' step, Up and Down by an hour), Enter and Space report the working time, and Backspace
        ''' and Delete report Nothing.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Dim digit As Integer = -1
            If TryResolveDigitFromKey(keyCode, digit) Then
                If Not _isEditingTime Then BeginManualEdit()
                TryAppendManualEditDigit(digit)
                Return True
            End If

            If _isEditingTime Then
                Return HandleManualEditKey(keyCode)
            End If

            Select Case keyCode
                Case Keys.Left
                    AdjustMinutes(-_minuteStep)
                    Return True
                Case Keys.Right
                    AdjustMinutes(_minuteStep)
                    Return True
                Case Keys.Up
                    AdjustHours(1)
                    Return True
                Case Keys.Down
                    AdjustHours(-1)
                    Return True
                Case Keys.Enter, Keys.Space
                    _onTimeSelected?.Invoke(_workingTime)
                    Return True
                Case Keys.Back, Keys.Delete
                    _onTimeSelected?.Invoke(Nothing)
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Any non-empty text starts manual entry. Only digit characters reach the buffer.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            If Not _isEditingTime Then BeginManualEdit()
            Return ApplyManualEditText(text)
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The order of these checks sets the priority when rectangles overlap: display, hour down,
        ''' hour up, minute down, minute up, Now, Clear, then Done.
        ''' </summary>
        Private Function HitTestTarget(ptPx As SKPoint) As HitTarget
            If _lastDisplayRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.DisplayEditor}
            If _lastHourDownRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.HourDown}
            If _lastHourUpRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.HourUp}
            If _lastMinuteDownRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.MinuteDown}
            If _lastMinuteUpRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.MinuteUp}
            If _lastNowRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.NowAction}
            If _lastClearRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.ClearAction}
            If _lastConfirmRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.ConfirmAction}
            Return New HitTarget With {.Part = HitPart.None}
        End Function

        ''' <summary>
        ''' Stepper, Now and Clear clicks first discard any unfinished manual entry, and the working
        ''' time is unchanged by that discard. Now takes the current time of day, clamped to the
        ''' range, and does not report it until Done. Done commits the buffer first. If the typed
        ''' value is invalid or out of range, the edit stays open and nothing is reported.
        ''' </summary>
        Private Sub Activate(part As HitPart)
            Select Case part
                Case HitPart.DisplayEditor
                    BeginManualEdit()
                Case HitPart.HourDown
                    If _isEditingTime Then CancelManualEdit()
                    AdjustHours(-1)
                Case HitPart.HourUp
                    If _isEditingTime Then CancelManualEdit()
                    AdjustHours(1)
                Case HitPart.MinuteDown
                    If _isEditingTime Then CancelManualEdit()
                    AdjustMinutes(-_minuteStep)
                Case HitPart.MinuteUp
                    If _isEditingTime Then CancelManualEdit()
                    AdjustMinutes(_minuteStep)
                Case HitPart.NowAction
                    If _isEditingTime Then CancelManualEdit()
                    Dim nowPreviousTime = _workingTime
                    _workingTime = ClampToRange(DRAVOLIOTimePicker.ResolveCurrentTimeOfDay())
                    StartTimeValueMotion(nowPreviousTime, _workingTime)
                    InvalidateVisual()
                Case HitPart.ClearAction
                    If _isEditingTime Then CancelManualEdit()
                    _onTimeSelected?.Invoke(Nothing)
                Case HitPart.ConfirmAction
                    If _isEditingTime AndAlso Not CommitManualEdit() Then Return
                    _onTimeSelected?.Invoke(_workingTime)
            End Select
        End Sub

        ''' <summary>
        ''' Prefills the buffer with the digits of the current working time and marks it all
        ''' selected, so the first digit replaces it. Hover is forced onto the display, which keeps
        ''' its highlight until the next mouse move hit-tests again.
        ''' </summary>
        Private Sub BeginManualEdit()
            _isEditingTime = True
            _editBuffer = DRAVOLIOTimePickerClockFormatPolicy.FormatManualEditDigits(_workingTime, _clockFormat)
            _editSelectAll = True
            _hoverTarget = New HitTarget With {.Part = HitPart.DisplayEditor}
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Discards the buffer and leaves the working time unchanged.
        ''' </summary>
        Private Sub CancelManualEdit()
            _isEditingTime = False
            _editBuffer = String.Empty
            _editSelectAll = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Returns False when not editing, or when the buffer does not form a time within the
        ''' bounds. On failure the edit state is kept so the entry can be corrected. On success the
        ''' value is normalized with a step of 1, so a typed minute is kept exactly rather than
        ''' snapped to _minuteStep as the steppers do.
        ''' </summary>
        Private Function CommitManualEdit() As Boolean
            If Not _isEditingTime Then
                Return False
            End If

            Dim manualTime As TimeSpan
            If TryBuildManualEditTime(_editBuffer, manualTime) AndAlso IsTimeWithinRange(manualTime) Then
                Dim previousTime = _workingTime
                _workingTime = DRAVOLIOTimePicker.NormalizeTime(manualTime, 1)
                StartTimeValueMotion(previousTime, _workingTime)
                _isEditingTime = False
                _editBuffer = String.Empty
                _editSelectAll = False
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return False
        End Function

        ''' <summary>
        ''' Enter commits and then reports. Tab commits without reporting. Escape discards. All
        ''' three are consumed even when the commit fails. Backspace and Delete clear the whole
        ''' buffer while it is selected, and otherwise drop the last digit. Other keys return False
        ''' so the host can handle them.
        ''' </summary>
        Private Function HandleManualEditKey(keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Enter
                    If CommitManualEdit() Then _onTimeSelected?.Invoke(_workingTime)
                    Return True
                Case Keys.Tab
                    CommitManualEdit()
                    Return True
                Case Keys.Escape
                    CancelManualEdit()
                    Return True
                Case Keys.Back, Keys.Delete
                    If _editSelectAll Then
                        _editBuffer = String.Empty
                        _editSelectAll = False
                    ElseIf _editBuffer.Length > 0 Then
                        _editBuffer = _editBuffer.Substring(0, _editBuffer.Length - 1)
                    End If
                    InvalidateVisual()
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Every character marks the input as consumed, and non-digit characters are skipped. As a
        ''' result, any non-empty text returns True whether or not a digit was accepted.
        ''' </summary>
        Private Function ApplyManualEditText(text As String) As Boolean
            Dim consumed = False
            Dim appended = False
            For Each ch In text
                consumed = True
                If ch >= "0"c AndAlso ch <= "9"c Then
                    appended = TryAppendManualEditDigit(DigitValue(ch)) OrElse appended
                End If
            Next
            Return appended OrElse consumed
        End Function

        ''' <summary>
        ''' Accepts a digit only when it is 0–9, the buffer has fewer than four digits, and the
        ''' policy allows the longer candidate. A selected buffer is emptied first. A fourth digit
        ''' that forms an in-range time commits and reports immediately, without Enter: for example
        ''' "093" plus "0" gives "0930". If the four digits are rejected, the buffer stays full and
        ''' further digits fail until Backspace.
        ''' </summary>
        Private Function TryAppendManualEditDigit(digit As Integer) As Boolean
            If digit < 0 OrElse digit > 9 Then
                Return False
            End If

            If _editSelectAll Then
                _editBuffer = String.Empty
                _editSelectAll = False
            End If

            If _editBuffer.Length >= 4 Then
                Return False
            End If

            Dim candidateDigits = _editBuffer & digit.ToString(CultureInfo.InvariantCulture)
            If Not IsManualEditDigitsCandidateAllowed(candidateDigits) Then
                Return False
            End If

            _editBuffer = candidateDigits
            Dim manualTime As TimeSpan
            If _editBuffer.Length = 4 AndAlso TryBuildManualEditTime(_editBuffer, manualTime) AndAlso IsTimeWithinRange(manualTime) Then
                Dim previousTime = _workingTime
                _workingTime = DRAVOLIOTimePicker.NormalizeTime(manualTime, 1)
                StartTimeValueMotion(previousTime, _workingTime)
                _isEditingTime = False
                _editBuffer = String.Empty
                _editSelectAll = False
                InvalidateVisual()
                _onTimeSelected?.Invoke(_workingTime)
            Else
                InvalidateVisual()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Masking with Keys.KeyCode strips modifier bits, so Shift or Ctrl with a digit key still
        ''' yields that digit. Both the top-row and numpad ranges map to 0–9; for example, NumPad7
        ''' gives 7.
        ''' </summary>
        Private Shared Function TryResolveDigitFromKey(
            keyCode As Keys,
            ByRef digit As Integer) As Boolean
            digit = -1
            Dim keyValue = CInt(keyCode) And CInt(Keys.KeyCode)
            If keyValue >= CInt(Keys.D0) AndAlso keyValue <= CInt(Keys.D9) Then
                digit = keyValue - CInt(Keys.D0)
                Return True
            End If
            If keyValue >= CInt(Keys.NumPad0) AndAlso keyValue <= CInt(Keys.NumPad9) Then
                digit = keyValue - CInt(Keys.NumPad0)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Puts the colon after the first two digits: "1" shows as "1", "12" as "12:", "123" as
        ''' "12:3" and "1230" as "12:30". An empty buffer shows the policy placeholder.
        ''' </summary>
        Private Function ResolveManualEditDisplayText() As String
            If _editBuffer.Length = 0 Then Return DRAVOLIOTimePickerClockFormatPolicy.FormatManualEditPlaceholder(_clockFormat)
            If _editBuffer.Length <= 2 Then Return _editBuffer & If(_editBuffer.Length = 2, ":", String.Empty)
            Return _editBuffer.Substring(0, 2) & ":" & _editBuffer.Substring(2)
        End Function

        ''' <summary>
        ''' Delegates to the policy with the resolved clock format and the current working time.
        ''' </summary>
        Private Function TryBuildManualEditTime(digits As String, ByRef value As TimeSpan) As Boolean
            Return DRAVOLIOTimePickerClockFormatPolicy.TryBuildManualEditTime(digits, _clockFormat, _workingTime, value)
        End Function

        Private Function IsManualEditDigitsCandidateAllowed(digits As String) As Boolean
            Return DRAVOLIOTimePickerClockFormatPolicy.IsManualEditDigitsCandidateAllowed(digits, _clockFormat)
        End Function

        ''' <summary>
        ''' Called only for the characters '0' to '9', so the result is 0 to 9; for example, '7'
        ''' gives 7.
        ''' </summary>
        Private Shared Function DigitValue(ch As Char) As Integer
            Return AscW(ch) - AscW("0"c)
        End Function

        ''' <summary>
        ''' Expressed as a change of 60 minutes per hour, so hour steps go through the same
        ''' normalization, clamping and animation as minute steps.
        ''' </summary>
        Private Sub AdjustHours(deltaHours As Integer)
            AdjustMinutes(deltaHours * 60)
        End Sub

        ''' <summary>
        ''' Adds the change, normalizes to the minute step and clamps to the bounds. At a bound the
        ''' time stays the same, and StartTimeValueMotion then returns early, so no pulse appears.
        ''' </summary>
        Private Sub AdjustMinutes(deltaMinutes As Integer)
            Dim previousTime = _workingTime
            _workingTime = ClampToRange(DRAVOLIOTimePicker.NormalizeTime(_workingTime.Add(TimeSpan.FromMinutes(deltaMinutes)), _minuteStep))
            StartTimeValueMotion(previousTime, _workingTime)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Rejects instead of clamping, and normalizes with a step of 1. Manual entry uses this
        ''' check so that a typed out-of-range time is refused rather than silently moved.
        ''' </summary>
        Private Function IsTimeWithinRange(value As TimeSpan) As Boolean
            Dim normalized = DRAVOLIOTimePicker.NormalizeTime(value, 1)
            If _minimumTime.HasValue AndAlso normalized < _minimumTime.Value Then Return False
            If _maximumTime.HasValue AndAlso normalized > _maximumTime.Value Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Normalizes to the minute step, then pins to the lower bound and then the upper one. If
        ''' the lower bound exceeds the upper, the result ends at the upper bound.
        ''' </summary>
        Private Function ClampToRange(value As TimeSpan) As TimeSpan
            Dim normalized = DRAVOLIOTimePicker.NormalizeTime(value, _minuteStep)
            If _minimumTime.HasValue AndAlso normalized < _minimumTime.Value Then normalized = _minimumTime.Value
            If _maximumTime.HasValue AndAlso normalized > _maximumTime.Value Then normalized = _maximumTime.Value
            Return normalized
        End Function

        ''' <summary>
        ''' Shrinks every side by the amount and snaps the result. Callers check the resulting width
        ''' and height themselves.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return PixelSnap.SnapRectHalf(New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount))
        End Function

        ''' <summary>
        ''' Compares only the part, which is all a HitTarget carries.
        ''' </summary>
        Private Shared Function SameHit(a As HitTarget, b As HitTarget) As Boolean
            Return a.Part = b.Part
        End Function

        Private Shared Function IsSameHit(target As HitTarget, part As HitPart) As Boolean
            Return target.Part = part
        End Function

        ''' <summary>
        ''' Does nothing when the time did not change. Any running pulse is stopped without a reset,
        ''' so progress can restart at 0. When the motion system declines to animate, the pulse
        ''' completes at once. Otherwise the runner repaints, applies each frame and completes
        ''' through the callbacks below.
        ''' </summary>
        Private Sub StartTimeValueMotion(previousTime As TimeSpan, nextTime As TimeSpan)
            If previousTime = nextTime Then
                Return
            End If

            StopTimeValueMotion(False)
            _timeValueMotionProgress = 0.0F
            _hasTimeValueMotion = True
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.ValueChange, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteTimeValueMotionFrame(Nothing)
                Return
            End If

            _timeValueMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOTimePickerClockView.ValueChange",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyTimeValueMotionFrame,
                AddressOf CompleteTimeValueMotionFrame,
                Nothing)
            _timeValueMotionRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Stores the clamped eased progress and repaints. Frames never report a time value; they
        ''' only fade the pulse.
        ''' </summary>
        Private Sub ApplyTimeValueMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            _timeValueMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasTimeValueMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Ends the motion: disposes the runner, resets progress to 1 and hides the pulse.
        ''' </summary>
        Private Sub CompleteTimeValueMotionFrame(frame As DRAVOLIOMotionFrame)
            StopTimeValueMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A reset is skipped only when a new motion is about to replace this one.
        ''' </summary>
        Private Sub StopTimeValueMotion(resetState As Boolean)
            If _timeValueMotionRunner IsNot Nothing Then
                _timeValueMotionRunner.Dispose()
                _timeValueMotionRunner = Nothing
            End If

            If resetState Then
                _timeValueMotionProgress = 1.0F
                _hasTimeValueMotion = False
            End If
        End Sub

        ''' <summary>
        ''' Fades the pulse with alpha 54 × (1 − progress). For example, at progress 0.25 this gives
        ''' 40.5, which Math.Round rounds to even as 40. The pulse is inset 3 dp from the display,
        ''' and its corner radius is reduced by 3 dp, to no less than 4 dp.
        ''' </summary>
        Private Sub DrawTimeValueMotionPulse(canvas As SKCanvas, display As SKRect, radius As Single, dpi As Single, brandPrimary As SKColor)
            If canvas Is Nothing OrElse Not _hasTimeValueMotion OrElse display.Width <= 1.0F OrElse display.Height <= 1.0F Then
                Return
            End If

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_timeValueMotionProgress)
            If progress >= 1.0F Then
                Return
            End If

            Dim pulseAlpha = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(54.0F * CDbl(1.0F - progress))))))
            If pulseAlpha <= CByte(0) Then
                Return
            End If

            Dim pulseRect = PixelSnap.SnapRectHalf(New SKRect(display.Left + (3.0F * dpi), display.Top + (3.0F * dpi), display.Right - (3.0F * dpi), display.Bottom - (3.0F * dpi)))
            If pulseRect.Width <= 1.0F OrElse pulseRect.Height <= 1.0F Then
                Return
            End If

            Using paint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = brandPrimary.WithAlpha(pulseAlpha),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(pulseRect, Math.Max(4.0F * dpi, radius - (3.0F * dpi)), Math.Max(4.0F * dpi, radius - (3.0F * dpi)), paint)
            End Using
        End Sub

        ''' <summary>
        ''' Disposes any active pulse runner and clears the pulse state before the base class
        ''' disposes.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            StopTimeValueMotion(True)
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
