' Combines two date pickers into one start/end range control that keeps the start no later than
' the end, clamps both ends to optional minimum and maximum bounds, and drops the time of day.
' Property setters, fluent methods, keyboard shortcuts and edits inside either picker all end in
' SetRangeNormalized. That method compares the new pair with the last committed pair, writes it
' back into the pickers under a re-entrancy flag, and then raises RangeChanged. Each picker's own
' limits are tied to the other picker's selection, so its calendar cannot form an inverted range.
' Layout places the pickers side by side with an arrow separator, or stacks them when space is
' narrow, and each committed change plays a fading outline animation over both pickers.
Imports System.Globalization
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Values
Imports Privarex.UI.Architecture
Imports Privarex.UI.Theming
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Diagnostics

Namespace Components
''' <summary>
''' Owns both child pickers for its lifetime: the constructor adds them as children and wires their
''' change handlers, and Dispose detaches those handlers.
''' </summary>
Public NotInheritable Class DRAVOLIODateRangePicker
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    ''' <summary>
    ''' The child pickers hold the visible dates, and StartDate and EndDate read straight from them,
    ''' so between commits they are the source of truth.
    ''' </summary>
    Private ReadOnly _startPicker As DRAVOLIODatePicker
    Private ReadOnly _endPicker As DRAVOLIODatePicker
    ''' <summary>
    ''' Written by ApplyEndpointLayout and read by Render, which skips the arrow separator when the
    ''' pickers are stacked.
    ''' </summary>
    Private _rangeStackedLayout As Boolean
    ''' <summary>
    ''' Separator rectangle in logical units from the last side-by-side layout. It is empty after a
    ''' stacked layout and before any layout, and then ResolveSeparatorBoundsPx recomputes the
    ''' geometry from pixel bounds.
    ''' </summary>
    Private _lastSeparatorBoundsLogical As SKRect = SKRect.Empty
    ''' <summary>
    ''' Overall bounds for both pickers, stored as date-only values; Nothing means no limit on that
    ''' side.
    ''' </summary>
    Private _minimumDate As DateTime? = Nothing
    Private _maximumDate As DateTime? = Nothing
    ''' <summary>
    ''' True while SetRangeNormalized writes into the pickers, so their SelectedDateChanged handlers
    ''' ignore those echoes instead of re-entering the setters.
    ''' </summary>
    Private _synchronizingEndpoints As Boolean
    ''' <summary>
    ''' Last pair passed to SetRangeNormalized. Change detection and the animation's before-state
    ''' come from here rather than from the pickers, which may already hold an edited value.
    ''' </summary>
    Private _committedStart As DateTime?
    Private _committedEnd As DateTime?
    ''' <summary>
    ''' Makes Dispose run its cleanup only once.
    ''' </summary>
    Private _disposedLocal As Boolean

    ''' <summary>
    ''' Raised only when the committed range actually changes and the caller asked for notification;
    ''' exceptions thrown by handlers are swallowed in RaiseRangeChangedSafe.
    ''' </summary>
    Public Event RangeChanged As EventHandler

    ''' <summary>
    ''' Animation state: progress runs from 0 to 1 and drives a fading outline. Progress 1 with
    ''' _hasRangeMotion False is the idle state. The two completeness flags record whether the range
    ''' before and after the change had both ends, which decides whether a connector line is drawn.
    ''' </summary>
    Private _rangeMotionRunner As DRAVOLIOMotionTimelineRunner
    Private _rangeMotionProgress As Single = 1.0F
    Private _hasRangeMotion As Boolean
    Private _rangeMotionHadCompleteRange As Boolean
    Private _rangeMotionHasCompleteRange As Boolean

    ''' <summary>
    ''' Resolved once for the type when the class is first used, and asserted in Render before any
    ''' drawing.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODateRangePicker))

    ''' <summary>
    ''' Placeholders, change handlers and child registration are all set up before any date is set;
    ''' the final ApplyEndpointConstraints copies the still-unset bounds into both pickers.
    ''' </summary>
    Public Sub New()
        _startPicker = DRAVOLIODatePicker.Create().WithPlaceholder("Start date")
        _endPicker = DRAVOLIODatePicker.Create().WithPlaceholder("End date")
        AddHandler _startPicker.SelectedDateChanged, AddressOf OnStartPickerSelectedDateChanged
        AddHandler _endPicker.SelectedDateChanged, AddressOf OnEndPickerSelectedDateChanged
        ChildLayerInternal.Add(_startPicker)
        ChildLayerInternal.Add(_endPicker)
        ApplyEndpointConstraints()
    End Sub

    ''' <summary>
    ''' Passes raiseChanged False, so no RangeChanged fires during construction. A non-empty initial
    ''' range still differs from the empty committed pair, so it does start the animation. Reversed
    ''' dates are swapped by SetRangeInternal.
    ''' </summary>
    Public Shared Function Create(Optional ByVal startDate As DateTime? = Nothing,
                                  Optional ByVal endDate As DateTime? = Nothing) As DRAVOLIODateRangePicker
        Dim picker As New DRAVOLIODateRangePicker()
        picker.SetRangeInternal(startDate, endDate, raiseChanged:=False)
        Return picker
    End Function

    Friend Shared Function [Default]() As DRAVOLIODateRangePicker
        Return Create()
    End Function

    ''' <summary>
    ''' The setter goes through SetStartDateInternal, which pushes the end date forward when the new
    ''' start lies after it.
    ''' </summary>
    Public Property StartDate As DateTime?
        Get
            Return _startPicker.SelectedDate
        End Get
        Set(value As DateTime?)
            SetStartDateInternal(value, raiseChanged:=True)
        End Set
    End Property

    ''' <summary>
    ''' The setter goes through SetEndDateInternal, which pulls the start date back when the new end
    ''' lies before it.
    ''' </summary>
    Public Property EndDate As DateTime?
        Get
            Return _endPicker.SelectedDate
        End Get
        Set(value As DateTime?)
            SetEndDateInternal(value, raiseChanged:=True)
        End Set
    End Property

    Public Property MinimumDate As DateTime?
        Get
            Return _minimumDate
        End Get
        Set(value As DateTime?)
            Dim normalized = NormalizeNullableDate(value)
            ' Only the date part is compared, so assigning the same day with a different time
            ' returns here without renormalizing.
            If NullableDatesEqual(_minimumDate, normalized) Then Return
            _minimumDate = normalized
            ' A minimum later than the maximum drags the maximum up to it, leaving a one-day
            ' window; WithDateBounds swaps a reversed pair instead.
            If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
                _maximumDate = _minimumDate
            End If
            ' The pickers receive the new limits first, then the current range is re-clamped; if
            ' clamping moved a date, RangeChanged fires.
            CloseEndpointCalendarsForPolicyChange()
            NormalizeCurrentRange(raiseChanged:=True)
        End Set
    End Property

    Public Property MaximumDate As DateTime?
        Get
            Return _maximumDate
        End Get
        Set(value As DateTime?)
            Dim normalized = NormalizeNullableDate(value)
            If NullableDatesEqual(_maximumDate, normalized) Then Return
            _maximumDate = normalized
            ' Mirror of the MinimumDate setter: a maximum earlier than the minimum drags the
            ' minimum down to it.
            If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _maximumDate.Value < _minimumDate.Value Then
                _minimumDate = _maximumDate
            End If
            CloseEndpointCalendarsForPolicyChange()
            NormalizeCurrentRange(raiseChanged:=True)
        End Set
    End Property

    Public Property StartPlaceholder As String
        Get
            Return _startPicker.Placeholder
        End Get
        Set(value As String)
            ' Null, empty or whitespace text falls back to the default placeholder; any other text
            ' is trimmed.
            _startPicker.Placeholder = NormalizePlaceholder(value, "Start date")
            InvalidateVisual()
        End Set
    End Property

    Public Property EndPlaceholder As String
        Get
            Return _endPicker.Placeholder
        End Get
        Set(value As String)
            _endPicker.Placeholder = NormalizePlaceholder(value, "End date")
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            ' Empty when neither date is set. With only one date set, the other side of the arrow
            ' is left blank.
            Return FormatRangeText(StartDate, EndDate, CultureInfo.CurrentCulture)
        End Get
    End Property

    Friend ReadOnly Property HasCompleteRange As Boolean
        Get
            Return StartDate IsNot Nothing AndAlso EndDate IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property RangeAccessibilityText As String
        Get
            Return BuildRangeAccessibilityText(StartDate, EndDate, CultureInfo.CurrentCulture)
        End Get
    End Property

    ''' <summary>
    ''' Unlike Create, this raises RangeChanged. Reversed arguments are swapped rather than
    ''' rejected.
    ''' </summary>
    Public Function WithRange(startDate As DateTime?, endDate As DateTime?) As DRAVOLIODateRangePicker
        SetRangeInternal(startDate, endDate, raiseChanged:=True)
        Return Me
    End Function

    Public Function WithDateBounds(minimumDate As DateTime?, maximumDate As DateTime?) As DRAVOLIODateRangePicker
        ' Both bounds are set before a single normalization, so no clamp runs against a
        ' half-updated pair. There is no early return for unchanged bounds, so the range is
        ' renormalized on every call.
        _minimumDate = NormalizeNullableDate(minimumDate)
        _maximumDate = NormalizeNullableDate(maximumDate)
        If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
            Dim nextMinimum = _minimumDate
            _minimumDate = _maximumDate
            _maximumDate = nextMinimum
        End If
        NormalizeCurrentRange(raiseChanged:=True)
        Return Me
    End Function

    Public Function WithPlaceholders(startPlaceholder As String, endPlaceholder As String) As DRAVOLIODateRangePicker
        Me.StartPlaceholder = startPlaceholder
        Me.EndPlaceholder = endPlaceholder
        Return Me
    End Function

    ''' <summary>
    ''' RangeChanged fires only if a date was set before, because SetRangeNormalized compares
    ''' against the committed pair.
    ''' </summary>
    Public Function ClearRange() As DRAVOLIODateRangePicker
        SetRangeInternal(Nothing, Nothing, raiseChanged:=True)
        Return Me
    End Function

    ''' <summary>
    ''' Shadows the base WithSize so the call returns this type for chaining.
    ''' </summary>
    Public Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODateRangePicker
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Both layout queries come from MeasureIntrinsicSize with the current SizeIntent;
    ''' CreateSizeContext handles a null layout context.
    ''' </summary>
    Friend Overloads Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Overloads Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Overloads Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim comboSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(136.0F)
        Dim comboMin = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
        ' Desired width fits two combo boxes plus 18 for the separator and 16 for the two 8-unit
        ' gaps that ApplyEndpointLayout uses at unit scale. For example, two 136-wide combos give
        ' 136 * 2 + 18 + 16 = 306.
        Dim desired = New SKSize(comboSize.Width * 2.0F + 18.0F + 16.0F, comboSize.Height)
        ' The minimum width is capped at 240, so it can be smaller than two minimum combos plus
        ' chrome.
        Dim minimum = New SKSize(Math.Min(comboMin.Width * 2.0F + 18.0F + 16.0F, 240.0F), comboMin.Height)
        ' Maximum size is unbounded in both directions. The insets come from the combo box
        ' metrics, and the touch hit inset is derived from the desired size and the context's
        ' density.
        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            minimum,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            DRAVOLIOSize.Normalize(intent),
            resolvedContext,
            False,
            False,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset(),
            DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, resolvedContext.Density),
            False)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If
        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Child rectangles are recomputed whenever this control's bounds change; this is the only
    ''' caller of ApplyEndpointLayout.
    ''' </summary>
    Protected Overrides Sub OnBoundsChanged()
        MyBase.OnBoundsChanged()
        ApplyEndpointLayout()
    End Sub

    Private Sub ApplyEndpointLayout()
        Dim bounds = BoundsLogical
        ' Bounds of one unit or less hide both pickers by giving them empty rectangles.
        ' _rangeStackedLayout and the separator rectangle keep their previous values in this case.
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            _startPicker.SetLocalLayoutBoundsInternal(SKRect.Empty)
            _endPicker.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Return
        End If

        ' The profile is resolved at density 1 because every rectangle here is in logical units;
        ' GapScale and ChromeScale then scale the base 8 gap and the 18 separator.
        Dim responsiveProfile = DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
            DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIORuntimeSizeProfileService.Current, 1.0F, Nothing),
            New SKSize(bounds.Width, bounds.Height),
            SizeIntent,
            Nothing)
        Dim gap As Single = 8.0F * responsiveProfile.GapScale
        Dim separatorWidth As Single = 18.0F * responsiveProfile.ChromeScale
        Dim comboMinHeight As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize().Height
        ' Stacking needs a compact profile or a width under 360, and also enough height for two
        ' minimum-height combos plus the gap. For example, with a combo minimum of 32 and gap 8,
        ' heights under 72 stay side by side even when narrow.
        Dim useStackedLayout As Boolean = (responsiveProfile.IsCompactOrSmaller OrElse
            bounds.Width < 360.0F) AndAlso
            bounds.Height >= comboMinHeight * 2.0F + gap
        _rangeStackedLayout = useStackedLayout

        If useStackedLayout Then
            ' Each picker takes half of the height left after the gap. Height 90 with gap 8 gives
            ' 41, so the start spans 0 to 41 and the end spans 49 to 90, with the end's bottom
            ' clamped to the control.
            Dim pickerHeight As Single = Math.Max(1.0F, (bounds.Height - gap) / 2.0F)
            Dim startBounds As New SKRect(bounds.Left, bounds.Top, bounds.Right, bounds.Top + pickerHeight)
            Dim endTop As Single = startBounds.Bottom + gap
            Dim endBounds As New SKRect(bounds.Left, endTop, bounds.Right, Math.Min(bounds.Bottom, endTop + pickerHeight))
            ' Cleared so a stale side-by-side separator is not reused.
            _lastSeparatorBoundsLogical = SKRect.Empty
            _startPicker.SetLocalLayoutBoundsInternal(startBounds)
            _endPicker.SetLocalLayoutBoundsInternal(endBounds)
        Else
            ' At unit scales, width 400 gives (400 - 18 - 16) / 2 = 183, so the start spans 0 to
            ' 183, the separator 191 to 209 and the end 217 to 400. The width is floored at 1 so
            ' tiny bounds never produce negative sizes.
            Dim pickerWidth As Single = Math.Max(1.0F, (bounds.Width - separatorWidth - gap * 2.0F) / 2.0F)
            Dim pickerHeight As Single = Math.Max(1.0F, bounds.Height)
            Dim top As Single = bounds.Top
            Dim startBounds As New SKRect(bounds.Left, top, bounds.Left + pickerWidth, top + pickerHeight)
            Dim separatorLeft As Single = startBounds.Right + gap
            _lastSeparatorBoundsLogical = New SKRect(separatorLeft, top, separatorLeft + separatorWidth, top + pickerHeight)
            Dim endLeft As Single = _lastSeparatorBoundsLogical.Right + gap
            ' The right edge is clamped to the control, so the width floor cannot push the end
            ' picker outside it.
            Dim endBounds As New SKRect(endLeft, top, Math.Min(bounds.Right, endLeft + pickerWidth), top + pickerHeight)
            _startPicker.SetLocalLayoutBoundsInternal(startBounds)
            _endPicker.SetLocalLayoutBoundsInternal(endBounds)
        End If
    End Sub

    ''' <summary>
    ''' Focusable only while visible and enabled, which are also the conditions under which
    ''' OnKeyDown acts.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return Visible AndAlso Enabled
    End Function

    ''' <summary>
    ''' Returns True for a handled shortcut and False for every other key or when disabled.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not Enabled Then Return False
        Select Case keyCode
            ' Delete and Backspace clear both dates, but only when at least one is set; on an
            ' empty range they fall through and are reported as unhandled.
            Case Keys.Delete, Keys.Back
                If StartDate IsNot Nothing OrElse EndDate IsNot Nothing Then
                    ClearRange()
                    Return True
                End If
            Case Keys.Home
                ' Home moves the start to the minimum. Because any clamped end is at or after the
                ' minimum, the end stays put. Without a minimum, the key is unhandled.
                If _minimumDate.HasValue Then
                    SetStartDateInternal(_minimumDate, raiseChanged:=True)
                    Return True
                End If
            Case Keys.End
                ' End moves the end to the maximum, mirroring Home; without a maximum the key is
                ' unhandled.
                If _maximumDate.HasValue Then
                    SetEndDateInternal(_maximumDate, raiseChanged:=True)
                    Return True
                End If
            Case Keys.Escape
                ' Escape re-applies constraints and re-clamps the pickers' current dates without
                ' raising RangeChanged, and is always reported as handled.
                NormalizeCurrentRange(raiseChanged:=False)
                Return True
        End Select
        Return False
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Nothing is drawn for a null canvas or context, or for bounds of a pixel or less.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        _contract.AssertConsumable()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' The arrow is drawn only in side-by-side mode. The motion overlay is drawn in both modes,
        ' on top of the arrow.
        If _rangeStackedLayout Then
            DrawDateRangeMotionOverlay(canvas, ctx, pixelBounds, dpi)
            Return
        End If

        Dim separatorBounds As SKRect = ResolveSeparatorBoundsPx(pixelBounds, dpi)
        If separatorBounds.Width <= 1.0F OrElse separatorBounds.Height <= 1.0F Then Return
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "→", separatorBounds, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText, ResolveSeparatorColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        DrawDateRangeMotionOverlay(canvas, ctx, pixelBounds, dpi)
    End Sub

    ''' <summary>
    ''' Normally scales the rectangle cached by the last side-by-side layout from logical units to
    ''' pixels. Without a usable cache, it recomputes the same geometry directly in pixels, scaling
    ''' the 8 gap and the 18 separator by dpi, and places the separator right after the start
    ''' picker's share of the width.
    ''' </summary>
    Private Function ResolveSeparatorBoundsPx(pixelBounds As SKRect, dpi As Single) As SKRect
        If _lastSeparatorBoundsLogical.Width > 1.0F AndAlso _lastSeparatorBoundsLogical.Height > 1.0F Then
            Return PixelSnap.SnapRectHalf(New SKRect(
                _lastSeparatorBoundsLogical.Left * dpi,
                _lastSeparatorBoundsLogical.Top * dpi,
                _lastSeparatorBoundsLogical.Right * dpi,
                _lastSeparatorBoundsLogical.Bottom * dpi))
        End If

        Dim responsiveProfile = DRAVOLIOResponsiveLayoutResolver.FromIntegration(
            DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIORuntimeSizeProfileService.Current, dpi, Nothing),
            pixelBounds,
            SizeIntent,
            Nothing)
        Dim gap As Single = 8.0F * dpi * responsiveProfile.GapScale
        Dim separatorWidth As Single = 18.0F * dpi * responsiveProfile.ChromeScale
        Dim pickerWidth As Single = Math.Max(1.0F, (pixelBounds.Width - separatorWidth - gap * 2.0F) / 2.0F)
        Dim left As Single = pixelBounds.Left + pickerWidth + gap
        Return PixelSnap.SnapRectHalf(New SKRect(left, pixelBounds.Top, left + separatorWidth, pixelBounds.Bottom))
    End Function

    ''' <summary>
    ''' Falls back to gray when the theme has no text colors.
    ''' </summary>
    Private Shared Function ResolveSeparatorColor(ctx As DRAVOLIOThemeContext) As SKColor
        Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing,
                  ctx.TextColorTheme.SecondaryText,
                  SKColors.Gray)
    End Function

    ''' <summary>
    ''' An edit made inside a picker is clamped, ordered and committed like a setter call. The flag
    ''' check drops notifications caused by SetRangeNormalized's own writes.
    ''' </summary>
    Private Sub OnStartPickerSelectedDateChanged(sender As Object, e As EventArgs)
        If _synchronizingEndpoints Then Return
        SetStartDateInternal(_startPicker.SelectedDate, raiseChanged:=True)
    End Sub

    Private Sub OnEndPickerSelectedDateChanged(sender As Object, e As EventArgs)
        If _synchronizingEndpoints Then Return
        SetEndDateInternal(_endPicker.SelectedDate, raiseChanged:=True)
    End Sub

    ''' <summary>
    ''' The incoming start is clamped, and the current end is re-clamped too, since the bounds may
    ''' have moved since it was set. If the start lands after the end, the end follows it: a start
    ''' of day 10 with an end of day 5 gives day 10 to day 10.
    ''' </summary>
    Private Sub SetStartDateInternal(value As DateTime?, raiseChanged As Boolean)
        Dim currentEnd = _endPicker.SelectedDate
        Dim normalizedStart = ClampDate(NormalizeNullableDate(value))
        Dim normalizedEnd = ClampDate(currentEnd)
        If normalizedStart.HasValue AndAlso normalizedEnd.HasValue AndAlso normalizedStart.Value > normalizedEnd.Value Then
            normalizedEnd = normalizedStart
        End If
        SetRangeNormalized(normalizedStart, normalizedEnd, raiseChanged)
    End Sub

    ''' <summary>
    ''' Mirror of SetStartDateInternal: an end before the start pulls the start back to the end.
    ''' </summary>
    Private Sub SetEndDateInternal(value As DateTime?, raiseChanged As Boolean)
        Dim currentStart = _startPicker.SelectedDate
        Dim normalizedStart = ClampDate(currentStart)
        Dim normalizedEnd = ClampDate(NormalizeNullableDate(value))
        If normalizedStart.HasValue AndAlso normalizedEnd.HasValue AndAlso normalizedEnd.Value < normalizedStart.Value Then
            normalizedStart = normalizedEnd
        End If
        SetRangeNormalized(normalizedStart, normalizedEnd, raiseChanged)
    End Sub

    ''' <summary>
    ''' Used when both ends arrive together, so a reversed pair is swapped rather than collapsed:
    ''' day 10 and day 5 become day 5 to day 10. Both values are clamped before the comparison.
    ''' </summary>
    Private Sub SetRangeInternal(startDate As DateTime?, endDate As DateTime?, raiseChanged As Boolean)
        Dim normalizedStart = ClampDate(NormalizeNullableDate(startDate))
        Dim normalizedEnd = ClampDate(NormalizeNullableDate(endDate))
        If normalizedStart.HasValue AndAlso normalizedEnd.HasValue AndAlso normalizedStart.Value > normalizedEnd.Value Then
            Dim tmp = normalizedStart
            normalizedStart = normalizedEnd
            normalizedEnd = tmp
        End If
        SetRangeNormalized(normalizedStart, normalizedEnd, raiseChanged)
    End Sub

    ''' <summary>
    ''' Picker limits are refreshed from the current bounds before the pickers' dates are read back
    ''' and re-clamped.
    ''' </summary>
    Private Sub NormalizeCurrentRange(raiseChanged As Boolean)
        ApplyEndpointConstraints()
        SetRangeInternal(_startPicker.SelectedDate, _endPicker.SelectedDate, raiseChanged)
    End Sub

    ''' <summary>
    ''' Single commit point for every range change. Callers pass dates that are already clamped and
    ''' ordered.
    ''' </summary>
    Private Sub SetRangeNormalized(startDate As DateTime?, endDate As DateTime?, raiseChanged As Boolean)
        Dim previousStart = _committedStart
        Dim previousEnd = _committedEnd
        ' Compared with the range as last committed, because a picker the user edited already
        ' holds its new date at this point.
        Dim changed = Not NullableDatesEqual(previousStart, startDate) OrElse Not NullableDatesEqual(previousEnd, endDate)
        _committedStart = startDate
        _committedEnd = endDate

        ' Picker writes inside the Try cannot re-enter through the handlers. The Finally clears
        ' the flag even if a picker throws; otherwise every later picker edit would be ignored.
        _synchronizingEndpoints = True
        Try
            ' The old limits are lifted first, so neither date is clamped to the other's old value.
            _startPicker.MaximumDate = _maximumDate
            _endPicker.MinimumDate = _minimumDate
            _startPicker.SelectedDate = startDate
            _endPicker.SelectedDate = endDate
            ' With both dates in place, each picker's limit is narrowed to the other picker's
            ' date.
            ApplyEndpointConstraints()
        Finally
            _synchronizingEndpoints = False
        End Try

        ' Animation, relayout and repaint run on any committed change, even when raiseChanged is
        ' False; only the event depends on that flag.
        If changed Then
            StartDateRangeMotion(previousStart, previousEnd, startDate, endDate)
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIODateRangePicker) & ".Range")
            InvalidateVisual()
            If raiseChanged Then
                RaiseRangeChangedSafe()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The start may not pass the end date, or the overall maximum when no end is chosen. The end
    ''' may not precede the start date, or the overall minimum. The outer sides take the overall
    ''' bounds directly.
    ''' </summary>
    Private Sub ApplyEndpointConstraints()
        ' This is a no-op if either picker is Nothing.
        If _startPicker Is Nothing OrElse _endPicker Is Nothing Then Return
        _startPicker.MinimumDate = _minimumDate
        _startPicker.MaximumDate = If(_endPicker.SelectedDate, _maximumDate)
        _endPicker.MinimumDate = If(_startPicker.SelectedDate, _minimumDate)
        _endPicker.MaximumDate = _maximumDate
    End Sub

    ''' <summary>
    ''' Drops the time, then clamps into the bounds: with a minimum of day 5, day 3 at 14:00 returns
    ''' day 5 at midnight. Nothing stays Nothing.
    ''' </summary>
    Private Function ClampDate(value As DateTime?) As DateTime?
        If value Is Nothing Then Return Nothing
        Dim result As DateTime = value.Value.Date
        If _minimumDate.HasValue AndAlso result < _minimumDate.Value Then result = _minimumDate.Value
        If _maximumDate.HasValue AndAlso result > _maximumDate.Value Then result = _maximumDate.Value
        Return result
    End Function

    Private Shared Function NormalizeNullableDate(value As DateTime?) As DateTime?
        Return If(value Is Nothing, Nothing, CType(New DateTime?(value.Value.Date), DateTime?))
    End Function

    ''' <summary>
    ''' Two nulls are equal, a null and a value are not, and two values compare by day only.
    ''' </summary>
    Private Shared Function NullableDatesEqual(a As DateTime?, b As DateTime?) As Boolean
        If a Is Nothing OrElse b Is Nothing Then
            Return a Is Nothing AndAlso b Is Nothing
        End If
        Return a.Value.Date = b.Value.Date
    End Function

    Private Shared Function NormalizePlaceholder(value As String, fallback As String) As String
        Dim result As String = If(value, String.Empty).Trim()
        Return If(result.Length = 0, fallback, result)
    End Function

    ''' <summary>
    ''' Shared by DisplayText and the accessibility text. It uses the culture's short date pattern,
    ''' and the current culture when none is given.
    ''' </summary>
    Friend Shared Function FormatRangeText(startDate As DateTime?, endDate As DateTime?, culture As CultureInfo) As String
        If startDate Is Nothing AndAlso endDate Is Nothing Then Return String.Empty
        Dim formatCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
        Dim startText As String = If(startDate Is Nothing, String.Empty, startDate.Value.Date.ToString("d", formatCulture))
        Dim endText As String = If(endDate Is Nothing, String.Empty, endDate.Value.Date.ToString("d", formatCulture))
        Return $"{startText} → {endText}"
    End Function

    ''' <summary>
    ''' Names the missing end in words instead of returning an arrow text with one blank side.
    ''' </summary>
    Friend Shared Function BuildRangeAccessibilityText(startDate As DateTime?, endDate As DateTime?, culture As CultureInfo) As String
        Dim formatCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
        If startDate IsNot Nothing AndAlso endDate IsNot Nothing Then
            Return "Date range " & FormatRangeText(startDate, endDate, formatCulture)
        ElseIf startDate IsNot Nothing Then
            Return "Date range start " & startDate.Value.Date.ToString("d", formatCulture) & "; end date not selected"
        ElseIf endDate IsNot Nothing Then
            Return "Date range end " & endDate.Value.Date.ToString("d", formatCulture) & "; start date not selected"
        End If
        Return "Date range not selected"
    End Function

    ''' <summary>
    ''' Only reapplies the endpoint limits from the current bounds.
    ''' </summary>
    Private Sub CloseEndpointCalendarsForPolicyChange()
        ApplyEndpointConstraints()
    End Sub

    ''' <summary>
    ''' A throwing subscriber is caught and passed to the diagnostic silencer, so the commit that
    ''' already happened is not interrupted and the caller never sees the exception.
    ''' </summary>
    Private Sub RaiseRangeChangedSafe()
        Try
            RaiseEvent RangeChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIODateRangePicker) & ".RangeChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseRangeChangedSafe))
        End Try
    End Sub

    ''' <summary>
    ''' Runs once. On managed disposal it stops any running animation and detaches the picker
    ''' handlers, swallowing cleanup failures so the base disposal still runs.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then Return
        _disposedLocal = True

        If disposing Then
            Try
                StopDateRangeMotion(resetState:=True)
                RemoveHandler _startPicker.SelectedDateChanged, AddressOf OnStartPickerSelectedDateChanged
                RemoveHandler _endPicker.SelectedDateChanged, AddressOf OnEndPickerSelectedDateChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Any running animation is stopped without a reset, then restarted from progress 0 with the
    ''' new before/after completeness. When the plan declines to animate, the completion handler
    ''' runs at once and returns to idle, so no overlay is drawn.
    ''' </summary>
    Private Sub StartDateRangeMotion(previousStart As DateTime?, previousEnd As DateTime?, nextStart As DateTime?, nextEnd As DateTime?)
        StopDateRangeMotion(resetState:=False)
        _rangeMotionHadCompleteRange = (previousStart IsNot Nothing AndAlso previousEnd IsNot Nothing)
        _rangeMotionHasCompleteRange = (nextStart IsNot Nothing AndAlso nextEnd IsNot Nothing)
        _rangeMotionProgress = 0.0F
        _hasRangeMotion = True

        Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.ValueChange, 0.0F, 1.0F)
        If Not plan.ShouldAnimate Then
            CompleteDateRangeMotionFrame(Nothing)
            Return
        End If

        ' The runner invalidates, feeds frames to ApplyDateRangeMotionFrame, and finally calls
        ' CompleteDateRangeMotionFrame, which disposes it.
        _rangeMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            NameOf(DRAVOLIODateRangePicker) & ".RangeFeedback",
            plan,
            AddressOf InvalidateVisual,
            AddressOf ApplyDateRangeMotionFrame,
            AddressOf CompleteDateRangeMotionFrame,
            Nothing)
        _rangeMotionRunner.Start()
    End Sub

    ''' <summary>
    ''' Null frames are ignored, and progress is clamped before it is stored.
    ''' </summary>
    Private Sub ApplyDateRangeMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        _rangeMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        _hasRangeMotion = True
        InvalidateVisual()
    End Sub

    Private Sub CompleteDateRangeMotionFrame(frame As DRAVOLIOMotionFrame)
        StopDateRangeMotion(resetState:=True)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Disposes the runner if there is one. With resetState, it returns to the idle state that
    ''' DrawDateRangeMotionOverlay skips.
    ''' </summary>
    Private Sub StopDateRangeMotion(resetState As Boolean)
        If _rangeMotionRunner IsNot Nothing Then
            _rangeMotionRunner.Dispose()
            _rangeMotionRunner = Nothing
        End If

        If resetState Then
            _rangeMotionProgress = 1.0F
            _hasRangeMotion = False
            _rangeMotionHadCompleteRange = False
            _rangeMotionHasCompleteRange = False
        End If
    End Sub

    ''' <summary>
    ''' Draws rounded outlines around both pickers that fade as progress rises. When either the old
    ''' or the new range had both ends, a connector joins the two outlines.
    ''' </summary>
    Private Sub DrawDateRangeMotionOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse Not _hasRangeMotion Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_rangeMotionProgress)
        ' Alpha fades linearly from 130 at progress 0 to 0 at progress 1, so progress 0.5 gives
        ' 65. Zero alpha ends the draw early.
        Dim alpha As Byte = RangeMotionAlpha(130, progress)
        If alpha = 0 Then Return

        ' Picker bounds are logical, so they are scaled by dpi and half-snapped the same way as
        ' the separator.
        Dim startRect As SKRect = LogicalToPixelRect(_startPicker.BoundsLogical, dpi)
        Dim endRect As SKRect = LogicalToPixelRect(_endPicker.BoundsLogical, dpi)
        If startRect.Width <= 1.0F OrElse startRect.Height <= 1.0F OrElse
           endRect.Width <= 1.0F OrElse endRect.Height <= 1.0F Then Return

        Dim accent As SKColor = ResolveDateRangeMotionAccent(ctx)
        Dim strokeWidth As Single = Math.Max(1.0F, 1.6F * dpi)
        ' The corner radius is 22% of the shorter picker but at least 6 units: two 40-high pickers
        ' at dpi 1 give max(6, 8.8) = 8.8.
        Dim radius As Single = Math.Max(6.0F * dpi, Math.Min(startRect.Height, endRect.Height) * 0.22F)

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = strokeWidth,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round,
            .Color = accent.WithAlpha(alpha),
            .BlendMode = SKBlendMode.SrcOver
        }
            Dim startOverlayRect As SKRect = InsetRangeMotionRect(startRect, 1.0F * dpi)
            Dim endOverlayRect As SKRect = InsetRangeMotionRect(endRect, 1.0F * dpi)
            canvas.DrawRoundRect(startOverlayRect, radius, radius, paint)
            canvas.DrawRoundRect(endOverlayRect, radius, radius, paint)

            If _rangeMotionHasCompleteRange OrElse _rangeMotionHadCompleteRange Then
                Dim startY As Single = startOverlayRect.MidY
                Dim endY As Single = endOverlayRect.MidY
                Dim startRight As Single = startOverlayRect.Right
                Dim endLeft As Single = endOverlayRect.Left
                ' When the outlines sit on one row with space between them, a horizontal line
                ' joins them, 4 units in from each edge. Otherwise a vertical line at the
                ' control's center spans from the start's bottom to the end's top.
                If Math.Abs(endY - startY) < 2.0F * dpi AndAlso endLeft > startRight Then
                    canvas.DrawLine(startRight + 4.0F * dpi, startY, endLeft - 4.0F * dpi, endY, paint)
                Else
                    Dim centerX As Single = pixelBounds.MidX
                    canvas.DrawLine(centerX, startOverlayRect.Bottom + 2.0F * dpi, centerX, endOverlayRect.Top - 2.0F * dpi, paint)
                End If
            End If
        End Using
    End Sub

    Private Shared Function LogicalToPixelRect(rect As SKRect, dpi As Single) As SKRect
        ' Empty input returns empty instead of being scaled and snapped.
        If rect.IsEmpty Then Return SKRect.Empty
        Return PixelSnap.SnapRectHalf(New SKRect(
            rect.Left * dpi,
            rect.Top * dpi,
            rect.Right * dpi,
            rect.Bottom * dpi))
    End Function

    Private Shared Function InsetRangeMotionRect(rect As SKRect, amount As Single) As SKRect
        Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
    End Function

    ''' <summary>
    ''' Prefers the brand primary color, then the semantic info color, then a fixed RGB color.
    ''' </summary>
    Private Shared Function ResolveDateRangeMotionAccent(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If
        Return New SKColor(64, 132, 246)
    End Function

    Private Shared Function RangeMotionAlpha(baseAlpha As Integer, progress As Single) As Byte
        ' The value is clamped to 0 through 255 before the byte conversion, so a base above 255
        ' cannot overflow it.
        Return CByte(Math.Round(Math.Max(0.0R, Math.Min(255.0R, baseAlpha * (1.0R - DRAVOLIOMotionSystem.ClampProgress(progress))))))
    End Function

End Class
End Namespace
