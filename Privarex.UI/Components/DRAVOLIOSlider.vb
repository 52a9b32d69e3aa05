' Provides a horizontal slider control that draws itself with SkiaSharp and takes mouse and
' keyboard input. It keeps two values. The semantic value is stored in _value and reported through
' ValueChanged. The render value is what the track and thumb show; it can trail the semantic value
' while a keyboard-driven motion timeline plays. Every change of range, value or step passes
' through DRAVOLIOSliderRangePolicy, then invalidates the visual. Render caches the track and
' thumb rectangles it drew, and the pointer handlers hit-test against that cache, so pointer input
' depends on at least one earlier paint.
Option Explicit On
Option Strict On

Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Desktop slider input with keyboard, pointer and compact value display.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSlider
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once when the type initializes. If ResolveContractOrThrow throws here, the
        ''' runtime wraps it in a TypeInitializationException and the class cannot be used at all.
        ''' Render asserts the contract on every paint.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSlider))

        Private _minimum As Double = 0.0R
        Private _maximum As Double = 100.0R
        ''' <summary>
        ''' Semantic value. It is only written by SetValueInternal, which normalizes it against
        ''' _minimum, _maximum and _step before storing.
        ''' </summary>
        Private _value As Double = 0.0R
        Private _step As Double = 1.0R
        Private _tickFrequency As Double = 10.0R
        Private _showTicks As Boolean = True
        Private _showValueLabel As Boolean
        Private _hoverThumb As Boolean
        Private _pressedThumb As Boolean
        Private _dragging As Boolean
        ''' <summary>
        ''' Present only while a keyboard-triggered value animation runs. StopValueMotion disposes
        ''' it and sets it to Nothing.
        ''' </summary>
        Private _valueMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Animated display value. It is read only when _hasVisualValueOverride is True; otherwise
        ''' rendering uses _value directly.
        ''' </summary>
        Private _visualValue As Double = 0.0R
        Private _hasVisualValueOverride As Boolean
        ''' <summary>
        ''' Written by Render and DrawThumb during each paint. PointToValue and the hover tests read
        ''' them afterwards, so they describe the geometry as last painted, in pixels.
        ''' </summary>
        Private _lastTrackRect As SKRect = SKRect.Empty
        Private _lastThumbRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Fires after the semantic value changes.
        ''' </summary>
        Public Event ValueChanged As EventHandler

        ''' <summary>
        ''' Fires after the range changes.
        ''' </summary>
        Public Event RangeChanged As EventHandler

        ''' <summary>
        ''' The range is applied before the value because SetValueInternal normalizes against
        ''' whatever range is current. Create(200, 500, 300) sets 200–500 first, so 300 is judged
        ''' against that range and not against the default 0–100. Neither call raises events, since
        ''' no subscriber can exist yet.
        ''' </summary>
        Public Shared Function Create(Optional minimum As Double = 0.0R, Optional maximum As Double = 100.0R, Optional value As Double = 0.0R) As DRAVOLIOSlider
            Dim slider As New DRAVOLIOSlider()
            slider.SetRangeInternal(minimum, maximum, raiseEvents:=False)
            slider.SetValueInternal(value, raiseEvents:=False)
            Return slider
        End Function

        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                ' Pairs the new minimum with the current maximum. NormalizeRange decides what
                ' happens when the new minimum is not below the maximum.
                SetRangeInternal(value, _maximum, raiseEvents:=True)
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                SetRangeInternal(_minimum, value, raiseEvents:=True)
            End Set
        End Property

        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                ' Goes through normalization, so the stored value may differ from the assigned
                ' one. Assignments within 1e-7 of the current value do nothing and raise no event.
                SetValueInternal(value, raiseEvents:=True)
            End Set
        End Property

        Public Property [Step] As Double
            Get
                Return _step
            End Get
            Set(value As Double)
                Dim normalizedStep As Double = DRAVOLIOSliderRangePolicy.NormalizeStep(value)
                If NearlyEqual(_step, normalizedStep) Then
                    Return
                End If

                _step = normalizedStep
                ' Re-fits the current value to the new step grid. Unlike a range change, this path
                ' can raise ValueChanged if the snapped value moves.
                SetValueInternal(_value, raiseEvents:=True)
                InvalidateVisual()
            End Set
        End Property

        Public Property TickFrequency As Double
            Get
                Return _tickFrequency
            End Get
            Set(value As Double)
                ' The tick spacing is sanitized with the same policy used for the step. DrawTicks
                ' later combines both values through ResolveTickFrequency.
                Dim normalized As Double = DRAVOLIOSliderRangePolicy.NormalizeStep(value)
                If NearlyEqual(_tickFrequency, normalized) Then
                    Return
                End If

                _tickFrequency = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowTicks As Boolean
            Get
                Return _showTicks
            End Get
            Set(value As Boolean)
                If _showTicks = value Then
                    Return
                End If

                _showTicks = value
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowValueLabel As Boolean
            Get
                Return _showValueLabel
            End Get
            Set(value As Boolean)
                If _showValueLabel = value Then
                    Return
                End If

                _showValueLabel = value
                ' The label adds 22 DIP to the preferred height (94 against 72), so the layout has
                ' to be re-measured as well as repainted.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSlider.ShowValueLabel")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Range changes made through this builder raise RangeChanged. The builder returns the same
        ''' instance so calls can be chained.
        ''' </summary>
        Public Function WithRange(minimum As Double, maximum As Double) As DRAVOLIOSlider
            SetRangeInternal(minimum, maximum, raiseEvents:=True)
            Return Me
        End Function

        Public Function WithValue(value As Double) As DRAVOLIOSlider
            Me.Value = value
            Return Me
        End Function

        Public Function WithStep(stepValue As Double) As DRAVOLIOSlider
            Me.[Step] = stepValue
            Return Me
        End Function

        ''' <summary>
        ''' Always turns ticks on, even when the frequency given equals the current one and the
        ''' TickFrequency setter returns early.
        ''' </summary>
        Public Function WithTicks(Optional tickFrequency As Double = 10.0R) As DRAVOLIOSlider
            ShowTicks = True
            Me.TickFrequency = tickFrequency
            Return Me
        End Function

        Public Function WithoutTicks() As DRAVOLIOSlider
            ShowTicks = False
            Return Me
        End Function

        Public Function WithValueLabel(Optional visible As Boolean = True) As DRAVOLIOSlider
            ShowValueLabel = visible
            Return Me
        End Function

        Public Function WithoutValueLabel() As DRAVOLIOSlider
            ShowValueLabel = False
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSlider
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout-participant members funnel into MeasureIntrinsicSize. They differ only in
        ''' which part of the result they return.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Preferred size is 360×72 DIP, or 360×94 when the value label is shown. The minimum is
        ''' 180×72 and the maximum width is 720. canGrowHeight is False, so the slider stretches
        ''' horizontally only. The padding matches the 16/12 DIP insets that Render subtracts from
        ''' its bounds.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(
            context As DRAVOLIOSizeContext,
            intent As DRAVOLIOSize
        ) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext =
                DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim labelHeight As Single = If(_showValueLabel, 94.0F, 72.0F)
            Dim preferred As New SKSize(360.0F, labelHeight)
            Dim minimum As New SKSize(180.0F, 72.0F)
            Dim padding As New DRAVOLIOLayoutInset(16.0F, 12.0F, 16.0F, 12.0F)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(preferred.Width * 2.0F, preferred.Height),
                intent,
                sizeContext,
                canGrowWidth:=True,
                canGrowHeight:=False,
                padding:=padding)
        End Function

        ''' <summary>
        ''' Without a layout context, EnsureContext(Nothing) supplies the size context, so measuring
        ''' works outside a layout pass.
        ''' </summary>
        Private Shared Function CreateSizeContext(
            context As DRAVOLIOLayoutMeasureContext
        ) As DRAVOLIOSizeContext
            Return If(
                context Is Nothing,
                DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing),
                context.ToSizeContext())
        End Function

        Protected Overrides Sub Render(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            pixelBounds As SKRect
        )
            ' Nothing is drawn, and the cached rectangles are left as they were, when the canvas
            ' or theme is missing or the bounds are at most one pixel on a side.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _contract.AssertConsumable()

            ' Design-unit lengths throughout Render are multiplied by this factor to get pixels.
            ' For example, the 16 DIP side inset becomes 32 px at a factor of 2.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim content As New SKRect(
                bounds.Left + 16.0F * dpi,
                bounds.Top + 12.0F * dpi,
                bounds.Right - 16.0F * dpi,
                bounds.Bottom - 12.0F * dpi)

            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                Return
            End If

            If _showValueLabel Then
                DrawValueLabel(canvas, ctx, New SKRect(content.Left, content.Top, content.Right, content.Top + 18.0F * dpi), dpi)
                ' The label reserves 25 DIP: 18 DIP for the text line plus 7 DIP of gap. The track
                ' is then centred in what remains.
                content.Top += 25.0F * dpi
            End If

            ' The track sits at mid-height of the content, but never closer than 12 DIP to its
            ' top. At factor 1 with a 72 px control, content is 48 px tall, so the track centre is
            ' 24 px below the content top.
            Dim trackCenterY As Single = content.Top + Math.Max(12.0F * dpi, content.Height * 0.5F)
            ' The track ends are inset by the thumb radius so the thumb stays inside the content
            ' at both extremes. Because the thumb grows from 20 to 24 DIP while pressed, the track
            ' shrinks by 4 DIP during a press. For a 360 px control at factor 1, the track is 308
            ' px wide at rest and 304 px while pressed.
            Dim thumbRadius As Single = ResolveThumbSizeDip() * 0.5F * dpi
            Dim minX As Single = content.Left + thumbRadius
            Dim maxX As Single = content.Right - thumbRadius

            If maxX <= minX Then
                Return
            End If

            ' The track is 6 DIP tall. It is cached before drawing so that PointToValue maps
            ' pointer positions against exactly this rectangle.
            _lastTrackRect = New SKRect(minX, trackCenterY - 3.0F * dpi, maxX, trackCenterY + 3.0F * dpi)
            DrawTrack(canvas, ctx, _lastTrackRect, dpi)
            If _showTicks Then
                DrawTicks(canvas, ctx, _lastTrackRect, dpi)
            End If
            ' DrawThumb must run before DrawFocusRing, because the ring is sized from the
            ' _lastThumbRect that DrawThumb writes.
            DrawThumb(canvas, ctx, _lastTrackRect, dpi)
            DrawFocusRing(canvas, ctx, _lastTrackRect, dpi)
        End Sub

        ''' <summary>
        ''' Shows the semantic _value, not the render value. During a keyboard animation the text
        ''' jumps at once while the thumb glides toward it.
        ''' </summary>
        Private Sub DrawValueLabel(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                FormatValue(_value),
                bounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, CByte(214), CByte(92))),
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Paints the full track in a faint muted colour, then overlays the filled portion from the
        ''' start edge up to the render value. In right-to-left mode the filled portion grows from
        ''' the right edge.
        ''' </summary>
        Private Sub DrawTrack(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, track As SKRect, dpi As Single)
            Dim radius As Single = PixelSnap.SafeRadius(3.0F * dpi)
            Dim inactiveColor As SKColor = ResolveMutedTextColor(ctx).WithAlpha(If(Enabled, CByte(56), CByte(92)))
            Dim activeColor As SKColor = ResolveAccentColor(ctx).WithAlpha(If(Enabled, CByte(210), CByte(92)))
            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = inactiveColor}
                canvas.DrawRoundRect(track, radius, radius, paint)
            End Using

            Dim ratio As Single = ValueRatio(ResolveRenderValue())
            Dim activeRect As SKRect
            If ResolveRightToLeft() Then
                activeRect = New SKRect(track.Right - track.Width * ratio, track.Top, track.Right, track.Bottom)
            Else
                activeRect = New SKRect(track.Left, track.Top, track.Left + track.Width * ratio, track.Bottom)
            End If
            ' Skips the active overlay when it would be under half a pixel wide, for example at
            ' the minimum value.
            If activeRect.Width <= 0.5F Then
                Return
            End If

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = activeColor}
                canvas.DrawRoundRect(PixelSnap.SnapRect(activeRect, dpi), radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' The loop runs from 0 to tickCount inclusive, so tickCount + 1 marks are drawn. If the
        ''' policy yields 10 for a 0–100 range with frequency 10, marks appear at 0, 10, …, 100.
        ''' Math.Min pins any overshooting last mark to the maximum.
        ''' </summary>
        Private Sub DrawTicks(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, track As SKRect, dpi As Single)
            Dim frequency As Double = DRAVOLIOSliderRangePolicy.ResolveTickFrequency(_tickFrequency, _step)
            Dim tickCount As Integer = DRAVOLIOSliderRangePolicy.ResolveTickCount(_minimum, _maximum, frequency)
            If tickCount <= 0 Then
                Return
            End If

            ' Marks are 5 DIP long, starting 5 DIP below the track bottom. The stroke width never
            ' drops below one pixel.
            Dim top As Single = track.Bottom + 5.0F * dpi
            Dim bottom As Single = top + 5.0F * dpi
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = ResolveMutedTextColor(ctx).WithAlpha(If(Enabled, CByte(112), CByte(92)))
            }
                For index As Integer = 0 To tickCount
                    Dim tickValue As Double = Math.Min(_maximum, _minimum + frequency * index)
                    Dim x As Single = ValueToX(tickValue, track)
                    canvas.DrawLine(x, top, x, bottom, paint)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Centres the thumb on the render value's x position and stores its rectangle for hover
        ''' tests and the focus ring. Hover, press and drag all give full opacity; the resting state
        ''' is 245. A disabled control always uses 92. A surface-coloured outline separates the
        ''' thumb from the track.
        ''' </summary>
        Private Sub DrawThumb(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, track As SKRect, dpi As Single)
            Dim size As Single = ResolveThumbSizeDip() * dpi
            Dim x As Single = ValueToX(ResolveRenderValue(), track)
            Dim y As Single = (track.Top + track.Bottom) * 0.5F
            _lastThumbRect = New SKRect(x - size * 0.5F, y - size * 0.5F, x + size * 0.5F, y + size * 0.5F)
            Dim alpha As Byte = CByte(245)
            If _pressedThumb OrElse _dragging Then
                alpha = CByte(255)
            ElseIf _hoverThumb Then
                alpha = CByte(255)
            End If

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, alpha, CByte(92)))}
                canvas.DrawOval(_lastThumbRect, paint)
            End Using

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 2.0F * dpi), .Color = ResolveSurfaceColor(ctx).WithAlpha(CByte(198))}
                canvas.DrawOval(_lastThumbRect, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Drawn only while the control has keyboard focus. The ring circles the thumb, inflated by
        ''' 3 DIP. It falls back to an oval around the track when no thumb rectangle has been
        ''' recorded.
        ''' </summary>
        Private Sub DrawFocusRing(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, track As SKRect, dpi As Single)
            If Not HasKeyboardFocus Then
                Return
            End If

            Dim focusRect As SKRect = _lastThumbRect
            If focusRect.IsEmpty Then
                focusRect = New SKRect(track.Left, track.Top - 8.0F * dpi, track.Right, track.Bottom + 8.0F * dpi)
            End If

            focusRect.Inflate(3.0F * dpi, 3.0F * dpi)
            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 2.0F * dpi), .Color = ResolveAccentColor(ctx).WithAlpha(CByte(176))}
                canvas.DrawOval(focusRect, paint)
            End Using
        End Sub

        ''' <summary>
        ''' While dragging, each move maps the pointer's x to a value with animation off, so the
        ''' thumb follows the cursor directly. Otherwise the move only updates the hover flag, and
        ''' repaints only when that flag changes.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            If Not Enabled Then
                Return
            End If

            If _dragging Then
                SetValueInternal(PointToValue(ptPx), raiseEvents:=True, animate:=False)
                Return
            End If

            Dim hover As Boolean = _lastThumbRect.Contains(ptPx.X, ptPx.Y)
            If _hoverThumb <> hover Then
                _hoverThumb = hover
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' A left press anywhere in the control, not just on the thumb, takes focus, starts a drag
        ''' and jumps the value to the pointer position. Any running animation is cut to its end
        ''' first, so the jump starts from the real value.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) OrElse Not Enabled Then
                Return False
            End If

            RequestFocus()
            _pressedThumb = True
            _dragging = True
            StopValueMotion(syncToSemanticValue:=True)
            SetValueInternal(PointToValue(ptPx), raiseEvents:=True, animate:=False)
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' The release position is applied one last time only if a drag was active. Any left-button
        ''' release is reported as handled. Hover is recomputed from the last painted thumb
        ''' rectangle.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            If _dragging Then
                SetValueInternal(PointToValue(ptPx), raiseEvents:=True, animate:=False)
            End If
            _pressedThumb = False
            _dragging = False
            _hoverThumb = _lastThumbRect.Contains(ptPx.X, ptPx.Y)
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Leaving the control mid-drag keeps the drag state, so a drag that wanders outside can
        ''' continue if further moves arrive.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If _dragging Then
                Return
            End If

            If _hoverThumb OrElse _pressedThumb Then
                ResetPointerState()
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' A cancelled pointer sequence clears hover, press and drag state without changing the
        ''' value.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Losing host focus ends any drag and snaps an in-flight animation to the semantic value,
        ''' so nothing keeps animating in the background.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
            StopValueMotion(syncToSemanticValue:=True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Arrow keys move by the policy's keyboard step. Left and Right swap direction in
        ''' right-to-left mode, while Up and Down never do. Page keys use the larger page step, and
        ''' Home/End jump to the range ends. All of these animate. Keys not listed return False so
        ''' the host can handle them elsewhere.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Dim keyboardStep As Double = ResolveKeyboardStep()
            Select Case keyCode
                Case Keys.Left
                    SetValueInternal(_value + If(ResolveRightToLeft(), keyboardStep, -keyboardStep), raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.Right
                    SetValueInternal(_value + If(ResolveRightToLeft(), -keyboardStep, keyboardStep), raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.Down
                    SetValueInternal(_value - keyboardStep, raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.Up
                    SetValueInternal(_value + keyboardStep, raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.PageDown
                    SetValueInternal(_value - DRAVOLIOSliderRangePolicy.ResolveKeyboardPageStep(_step, _minimum, _maximum), raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.PageUp
                    SetValueInternal(_value + DRAVOLIOSliderRangePolicy.ResolveKeyboardPageStep(_step, _minimum, _maximum), raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.Home
                    SetValueInternal(_minimum, raiseEvents:=True, animate:=True)
                    Return True
                Case Keys.End
                    SetValueInternal(_maximum, raiseEvents:=True, animate:=True)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Pointer focus follows the same rule as keyboard focus: the control must be visible and
        ''' enabled.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' The range is normalized on copies of the arguments. Changes within 1e-7 on both ends are
        ''' ignored.
        ''' </summary>
        Private Sub SetRangeInternal(minimum As Double, maximum As Double, raiseEvents As Boolean)
            Dim normalizedMinimum As Double = minimum
            Dim normalizedMaximum As Double = maximum
            DRAVOLIOSliderRangePolicy.NormalizeRange(normalizedMinimum, normalizedMaximum)

            If NearlyEqual(_minimum, normalizedMinimum) AndAlso NearlyEqual(_maximum, normalizedMaximum) Then
                Return
            End If

            _minimum = normalizedMinimum
            _maximum = normalizedMaximum
            ' The current value is re-fitted to the new range without raising ValueChanged. When
            ' the range change forces the value to move, listeners hear only RangeChanged, and
            ' only if raiseEvents is set.
            SetValueInternal(_value, raiseEvents:=False)
            StopValueMotion(syncToSemanticValue:=True)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSlider.Range")
            If raiseEvents Then
                RaiseRangeChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' renderFromValue is captured before _value is overwritten, so a new animation starts from
        ''' where the thumb currently appears, even mid-way through an earlier animation. Animation
        ''' is refused while dragging. Any other non-animated change drops the visual override so
        ''' the thumb jumps to the new value.
        ''' </summary>
        Private Sub SetValueInternal(candidate As Double, raiseEvents As Boolean, Optional animate As Boolean = False)
            Dim normalized As Double = NormalizeValue(candidate)
            If NearlyEqual(_value, normalized) Then
                Return
            End If

            Dim renderFromValue As Double = ResolveRenderValue()
            _value = normalized
            If animate AndAlso Not _dragging Then
                StartValueMotion(renderFromValue, normalized)
            Else
                StopValueMotion(syncToSemanticValue:=True)
            End If

            If raiseEvents Then
                RaiseValueChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        Private Function NormalizeValue(candidate As Double) As Double
            Return DRAVOLIOSliderRangePolicy.NormalizeValue(candidate, _minimum, _maximum, _step)
        End Function

        ''' <summary>
        ''' Uses an absolute tolerance of 1e-7. Any change smaller than that counts as no change, so
        ''' it neither stores the value nor raises an event.
        ''' </summary>
        Private Shared Function NearlyEqual(left As Double, right As Double) As Boolean
            Return Math.Abs(left - right) <= 0.0000001R
        End Function

        ''' <summary>
        ''' Returns the value's 0–1 position within the range, clamped at both ends. A span of 1e-6
        ''' or less gives 0, which avoids dividing by zero. For example, 25 in 0–100 gives 0.25.
        ''' </summary>
        Private Function ValueRatio(value As Double) As Single
            Dim span As Double = _maximum - _minimum
            If span <= 0.000001R Then
                Return 0.0F
            End If

            Return CSng(Math.Max(0.0R, Math.Min(1.0R, (value - _minimum) / span)))
        End Function

        Private Function ValueToX(value As Double, track As SKRect) As Single
            Dim ratio As Single = ValueRatio(value)
            If ResolveRightToLeft() Then
                Return track.Right - track.Width * ratio
            End If

            Return track.Left + track.Width * ratio
        End Function

        ''' <summary>
        ''' Before the first paint the cached track is empty, and the current value comes back
        ''' unchanged. Otherwise the pointer x is clamped to the track and converted linearly. On a
        ''' 308 px track in 0–100, a point 77 px from the left edge gives 25, or 75 in right-to-left
        ''' mode. Step snapping happens later in SetValueInternal.
        ''' </summary>
        Private Function PointToValue(ptPx As SKPoint) As Double
            If _lastTrackRect.IsEmpty OrElse _lastTrackRect.Width <= 0.5F Then
                Return _value
            End If

            Dim ratio As Double = (CDbl(ptPx.X) - _lastTrackRect.Left) / _lastTrackRect.Width
            ratio = Math.Max(0.0R, Math.Min(1.0R, ratio))
            If ResolveRightToLeft() Then
                ratio = 1.0R - ratio
            End If

            Return _minimum + (_maximum - _minimum) * ratio
        End Function

        ''' <summary>
        ''' The larger pressed size affects both the drawn thumb and the track insets computed in
        ''' Render.
        ''' </summary>
        Private Function ResolveThumbSizeDip() As Single
            Return If(_pressedThumb OrElse _dragging, 24.0F, 20.0F)
        End Function

        ''' <summary>
        ''' Overridden visual values go back through NormalizeValue, so an animated frame can never
        ''' be drawn outside the current range.
        ''' </summary>
        Private Function ResolveRenderValue() As Double
            If _hasVisualValueOverride Then
                Return NormalizeValue(_visualValue)
            End If

            Return _value
        End Function

        ''' <summary>
        ''' The previous runner is disposed without syncing, which keeps the current visual value as
        ''' the new starting point. The range span, floored at 1e-6, is passed as the total distance
        ''' so the plan can scale duration to how far the value travels. The runner calls back into
        ''' InvalidateVisual, ApplyValueMotionFrame and CompleteValueMotionFrame.
        ''' </summary>
        Private Sub StartValueMotion(fromValue As Double, toValue As Double)
            StopValueMotion(syncToSemanticValue:=False)

            fromValue = NormalizeValue(fromValue)
            toValue = NormalizeValue(toValue)
            _visualValue = fromValue
            _hasVisualValueOverride = True

            Dim totalRangeDip As Single = CSng(Math.Max(0.000001R, _maximum - _minimum))
            Dim plan As DRAVOLIOMotionTransitionPlan =
                DRAVOLIOMotionSystem.CreateDistanceScaledTransitionPlan(
                    DRAVOLIOMotionTokenId.ValueScrub,
                    CSng(fromValue),
                    CSng(toValue),
                    totalRangeDip)

            _valueMotionRunner =
                DRAVOLIOMotionSystem.CreateTimelineRunner(
                    Me,
                    "DRAVOLIOSlider.ValueScrub",
                    plan,
                    AddressOf InvalidateVisual,
                    AddressOf ApplyValueMotionFrame,
                    AddressOf CompleteValueMotionFrame,
                    Nothing)
            _valueMotionRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Each frame replaces the visual value with the frame's normalized value and requests a
        ''' repaint. Null frames are ignored.
        ''' </summary>
        Private Sub ApplyValueMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            _visualValue = NormalizeValue(frame.Value)
            _hasVisualValueOverride = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' When the timeline finishes, the override is dropped so rendering falls back to the
        ''' semantic _value.
        ''' </summary>
        Private Sub CompleteValueMotionFrame(frame As DRAVOLIOMotionFrame)
            StopValueMotion(syncToSemanticValue:=True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly: with no runner, only the optional sync runs. Syncing copies
        ''' _value into the visual value and clears the override flag.
        ''' </summary>
        Private Sub StopValueMotion(syncToSemanticValue As Boolean)
            If _valueMotionRunner IsNot Nothing Then
                _valueMotionRunner.Dispose()
                _valueMotionRunner = Nothing
            End If

            If syncToSemanticValue Then
                _visualValue = _value
                _hasVisualValueOverride = False
            End If
        End Sub

        Private Function ResolveKeyboardStep() As Double
            Return DRAVOLIOSliderRangePolicy.ResolveKeyboardStep(_step, _minimum, _maximum)
        End Function

        Private Shared Function FormatValue(value As Double) As String
            Return DRAVOLIOSliderRangePolicy.FormatValue(value)
        End Function

        ''' <summary>
        ''' Reads the current localization setting on every call rather than a per-control flag.
        ''' Drawing, hit-testing and arrow keys therefore all mirror together.
        ''' </summary>
        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing, ctx.SurfaceTheme.SurfaceMid, SKColors.White)
        End Function

        Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, Color.Text.Primary)
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.MutedText, SKColors.Gray)
        End Function

        ''' <summary>
        ''' Falls back from the brand colour to the semantic info colour, then to a fixed blue, so
        ''' the control still draws with a partial or missing theme.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SKColors.DodgerBlue
        End Function

        Private Sub ResetPointerState()
            _hoverThumb = False
            _pressedThumb = False
            _dragging = False
        End Sub

        ''' <summary>
        ''' ValueChanged fires after _value is already stored. Exceptions thrown by subscribers are
        ''' passed to DRAVOLIOExceptionSilencer so they do not escape into the input or setter path
        ''' that raised the event.
        ''' </summary>
        Private Sub RaiseValueChangedSafe()
            Try
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSlider.ValueChanged", "RaiseValueChangedSafe")
            End Try
        End Sub

        Private Sub RaiseRangeChangedSafe()
            Try
                RaiseEvent RangeChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSlider.RangeChanged", "RaiseRangeChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' Disposes any active motion runner so its callbacks stop reaching this control once it is
        ''' disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                StopValueMotion(syncToSemanticValue:=True)
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
