' Implements a time-of-day picker control that paints a field with a clock icon and opens a clock
' pop-up as a float through a float runtime. The control owns the selected time, optional minimum
' and maximum bounds and a minute step. Every incoming time is wrapped into one day and clamped
' into the bounds before it is stored. Mouse and keyboard input either toggle the pop-up or change
' the time directly. The pop-up is shown through a DropDownService built from three callbacks that
' check, close and show the float. `_isClockOpen` tracks the open state locally, and close paths
' and the float's OnClosed callback bring it back in line with the runtime.
Imports System
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Enums
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Timing
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.Values
Imports SkiaSharp
Imports Privarex.UI.Components.ListPopup

Namespace Components
''' <summary>
'''     Ready-to-use time picker component rendered with the DRAVOLIO design system.
'''     The selected time is project-side state; runtime only mediates the clock float.
''' </summary>
Public NotInheritable Class DRAVOLIOTimePicker
    Inherits DRAVOLIOControlBase
    Implements IMASControlRuntimeServicesConsumer
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutSemanticBoundsProvider

    ''' <summary>
    ''' Resolved once for the type and shared by all instances; the painters and interaction
    ''' resolver read it on every render.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTimePicker))
    Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

    ''' <summary>
    ''' Built in the constructor from this control's own callbacks, so it always reaches the float
    ''' runtime through ResolveFloatRuntime.
    ''' </summary>
    Private ReadOnly _popupService As DropDownService

    ''' <summary>
    ''' Null means no time is chosen; the field then shows the placeholder instead.
    ''' </summary>
    Private _selectedTime As TimeSpan? = Nothing
    Private _minimumTime As TimeSpan? = Nothing
    Private _maximumTime As TimeSpan? = Nothing
    ''' <summary>
    ''' Kept within 1..60 by NormalizeMinuteStep; Left/Right keys move the time by this many
    ''' minutes.
    ''' </summary>
    Private _minuteStep As Integer = 5
    Private _placeholder As String = "Select time..."

    Private _hover As Boolean
    Private _pressed As Boolean
    ''' <summary>
    ''' Local view of whether the clock float is up; IsCurrentClockHandleOpen asks the runtime for
    ''' the real state.
    ''' </summary>
    Private _isClockOpen As Boolean

    ''' <summary>
    ''' Snapped base rectangle from the last Render, reused as an anchor fallback when no layout
    ''' float anchor is available.
    ''' </summary>
    Private _lastPixelBounds As SKRect

    Private _floatRuntime As DRAVOLIOFloatRuntime
    Private _runtimeServices As DRAVOLIOControlRuntimeServices

    Public Event SelectedTimeChanged As EventHandler

    Public Sub New()
        ' Passes three callbacks to the service: whether a handle is still open, a programmatic
        ' close of a handle, and the show path through ShowClockFloat. The first two return False
        ' when there is no runtime or handle, or when the runtime throws.
        _popupService = New DropDownService(
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim runtime = ResolveFloatRuntime()
                If runtime Is Nothing OrElse handle Is Nothing Then Return False
                Try
                    Return runtime.IsOpen(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.IsClockOpen")
                    Return False
                End Try
            End Function,
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim runtime = ResolveFloatRuntime()
                If runtime Is Nothing OrElse handle Is Nothing Then Return False
                Try
                    Return runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.CloseClockFloat")
                    Return False
                End Try
            End Function,
            Function(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) ShowClockFloat(ownerKey, content, boundsPx))
    End Sub

    Public Shared Function Create() As DRAVOLIOTimePicker
        Return New DRAVOLIOTimePicker()
    End Function

    Friend Shared Function [Default]() As DRAVOLIOTimePicker
        Return Create()
    End Function

    Friend Property FloatRuntime As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
        Set(value As DRAVOLIOFloatRuntime)
            ' Returns early when the runtime is unchanged, so reassigning the same instance does
            ' not close an open clock.
            If ReferenceEquals(_floatRuntime, value) Then Return
            ' Closes before the field is replaced, so a close that resolves the runtime still
            ' reaches the runtime that showed the float.
            CloseClockSafe()
            _floatRuntime = value
            InvalidateVisual()
        End Set
    End Property

    Friend Property SurfaceSizeProvider As Func(Of SKSizeI) = Nothing

    Public Property SelectedTime As TimeSpan?
        Get
            Return _selectedTime
        End Get
        Set(value As TimeSpan?)
            ' Passes True so SelectedTimeChanged is raised, but only if the wrapped and clamped
            ' value differs from the stored one. For example, with a minimum of 09:00, setting
            ' 07:00 stores 09:00.
            SetSelectedTimeInternal(value, True)
        End Set
    End Property

    Public Property MinimumTime As TimeSpan?
        Get
            Return _minimumTime
        End Get
        Set(value As TimeSpan?)
            Dim normalized = NormalizeNullableTime(value, _minuteStep)
            If NullableTimesEqual(_minimumTime, normalized) Then Return
            _minimumTime = normalized

            ' A new minimum above the maximum raises the maximum to match, so the range becomes a
            ' single point. WithTimeRange swaps the two instead.
            If _maximumTime.HasValue AndAlso _minimumTime.HasValue AndAlso _minimumTime.Value > _maximumTime.Value Then
                _maximumTime = _minimumTime
            End If

            ' Re-clamps the current selection into the new range without raising
            ' SelectedTimeChanged.
            SetSelectedTimeInternal(_selectedTime, False)
            ' An open clock was built with the old bounds, so it is closed rather than left
            ' showing stale limits.
            CloseClockIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property MaximumTime As TimeSpan?
        Get
            Return _maximumTime
        End Get
        Set(value As TimeSpan?)
            Dim normalized = NormalizeNullableTime(value, _minuteStep)
            If NullableTimesEqual(_maximumTime, normalized) Then Return
            _maximumTime = normalized

            ' Mirrors MinimumTime: a maximum below the minimum pulls the minimum down to it.
            If _minimumTime.HasValue AndAlso _maximumTime.HasValue AndAlso _maximumTime.Value < _minimumTime.Value Then
                _minimumTime = _maximumTime
            End If

            SetSelectedTimeInternal(_selectedTime, False)
            CloseClockIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property MinuteStep As Integer
        Get
            Return _minuteStep
        End Get
        Set(value As Integer)
            ' Clamps to 1..60, so 0 becomes 1 and 90 becomes 60. The early return below compares
            ' the clamped value.
            Dim normalized = NormalizeMinuteStep(value)
            If _minuteStep = normalized Then Return
            _minuteStep = normalized
            ' Bounds and selection go through normalization again with the new step, then min ≤
            ' max is restored the same way the MinimumTime setter does.
            _minimumTime = NormalizeNullableTime(_minimumTime, _minuteStep)
            _maximumTime = NormalizeNullableTime(_maximumTime, _minuteStep)
            If _minimumTime.HasValue AndAlso _maximumTime.HasValue AndAlso _minimumTime.Value > _maximumTime.Value Then
                _maximumTime = _minimumTime
            End If
            SetSelectedTimeInternal(_selectedTime, False)
            CloseClockIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property Placeholder As String
        Get
            Return _placeholder
        End Get
        Set(value As String)
            ' Null, empty or whitespace-only input falls back to the default prompt, so the field
            ' never measures or draws an empty label.
            Dim normalized = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then normalized = "Select time..."
            If String.Equals(_placeholder, normalized, StringComparison.Ordinal) Then Return
            _placeholder = normalized
            ' The placeholder is the measured text when no time is set, so a change can alter the
            ' preferred size.
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            ' Empty rather than the placeholder, so callers can tell "no time" apart from a
            ' formatted value.
            If Not _selectedTime.HasValue Then Return String.Empty
            Return FormatTime(_selectedTime.Value)
        End Get
    End Property

    Public Function WithSelectedTime(value As TimeSpan) As DRAVOLIOTimePicker
        SelectedTime = value
        Return Me
    End Function

    Public Function ClearTime() As DRAVOLIOTimePicker
        SelectedTime = Nothing
        Return Me
    End Function

    Public Function WithTimeRange(minimumTime As TimeSpan?, maximumTime As TimeSpan?) As DRAVOLIOTimePicker
        ' Sets both bounds before any ordering check, so passing them reversed is accepted. For
        ' example, (18:00, 08:00) becomes 08:00..18:00 through the swap below.
        _minimumTime = NormalizeNullableTime(minimumTime, _minuteStep)
        _maximumTime = NormalizeNullableTime(maximumTime, _minuteStep)
        If _minimumTime.HasValue AndAlso _maximumTime.HasValue AndAlso _minimumTime.Value > _maximumTime.Value Then
            Dim swap = _minimumTime.Value
            _minimumTime = _maximumTime
            _maximumTime = swap
        End If
        SetSelectedTimeInternal(_selectedTime, False)
        CloseClockIfOpenForPolicyChange()
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithMinuteStep(value As Integer) As DRAVOLIOTimePicker
        MinuteStep = value
        Return Me
    End Function

    Public Function WithPlaceholder(value As String) As DRAVOLIOTimePicker
        Placeholder = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTimePicker
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOTimePicker
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOTimePicker
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTimePicker
        ' Negative width or height collapses to zero instead of producing an inverted rectangle.
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        Return Me
    End Function

    Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOTimePicker
        FloatRuntime = runtime
        Return Me
    End Function

    Friend Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIOTimePicker
        SurfaceSizeProvider = provider
        Return Me
    End Function

    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        ' Rebinding the same services is a no-op; a different instance first closes any clock
        ' shown through the old services.
        If ReferenceEquals(_runtimeServices, services) Then Return
        CloseClockSafe()
        _runtimeServices = services
        InvalidateVisual()
    End Sub

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim layoutContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Measures the text that would actually be drawn, so the preferred width follows the
        ' formatted time or the placeholder.
        Dim measureText As String = If(String.IsNullOrEmpty(DisplayText), _placeholder, DisplayText)
        Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(MeasureIntrinsicText(layoutContext, measureText))
        Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
        Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset()
        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            minimum,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            layoutContext,
            False,
            False,
            contentInset,
            DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, layoutContext.Density),
            False)
    End Function

    Friend Function ResolveLayoutSemanticBounds(
        outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
        ' Ignores the measured bounds and size result; semantic bounds come only from the default
        ' slot, using the input pop-up trigger policy.
        Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInputPopupTriggerSurface(defaultSlot)
    End Function

    Private Shared Function MeasureIntrinsicText(context As DRAVOLIOSizeContext, text As String) As Single
        Dim result As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            context?.IntegrationContext,
            If(text, String.Empty), [DRAVOLIOTextStyle].SelectionText,
            Single.PositiveInfinity,
            False)
        ' Guards against a negative measured width reaching the size resolver.
        Return Math.Max(0.0F, result.Size.Width)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' With no layout context, a default size context is used so measurement still works.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Skips painting slivers 1 px wide or smaller, which could not hold a readable surface.
        If pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return

        _contract.AssertConsumable()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim app = ctx.Theme
        If app Is Nothing Then Return
        Dim surface = [DRAVOLIOAppThemeContracts].Foundation(app).Surface
        If surface Is Nothing Then Return
        Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
        Dim rBase As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, metrics)
        If rBase.Width <= 1 OrElse rBase.Height <= 1 Then Return

        ' Stored only once the snapped rectangle is usable, so ToggleClock never anchors to a
        ' degenerate rectangle from a skipped frame.
        _lastPixelBounds = rBase

        ' The drop shadow is left out when disabled. Each later draw paints over the earlier ones:
        ' surface, state overlay, icon, then text.
        If Enabled Then
            _shadowPainter.DrawLayeredShadow(canvas, rBase, _contract, dpi, surface)
        End If

        _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)
        DrawInteractionOverlay(canvas, app, rBase, dpi)
        DrawClockIcon(canvas, ctx, rBase, dpi)
        DrawText(canvas, ctx, rBase, dpi)
    End Sub

    Private Sub DrawInteractionOverlay(canvas As SKCanvas, app As IMASAppTheme, rBase As SKRect, dpi As Single)
        If canvas Is Nothing OrElse app Is Nothing Then Return
        Dim state As DRAVOLIOInteractionState = ResolveInteractionState()
        ' The plain Enabled state has no overlay; hover, press, focus and disabled states each get
        ' one, as long as the resolver enables a fill or a ring.
        If state = DRAVOLIOInteractionState.Enabled Then Return
        Dim overlay = DRAVOLIOInteractionResolver.Build(_contract, state, app, DRAVOLIOVisualInteractionIntent.Normal)
        If Not (overlay.FillEnabled OrElse overlay.RingEnabled) Then Return
        DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, rBase, _contract, overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
    End Sub

    Private Sub DrawText(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rBase As SKRect, dpi As Single)
        Dim input As IMASInputTheme = ctx.InputTheme
        If input Is Nothing Then Return
        Dim currentText As String = DisplayText
        Dim labelText As String = If(String.IsNullOrEmpty(currentText), _placeholder, currentText)
        ' Color depends on disabled state and on whether a real time is shown, so placeholder text
        ' can be styled differently from a value.
        Dim textColor As SKColor = TypographyTextPrimitives.ResolveInputLikeTextColor(input, Not Enabled, currentText)
        Dim contentRect As SKRect = ResolveTextContentBoundsPx(rBase, dpi)
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            labelText,
            contentRect,
            dpi,
            [DRAVOLIOTextStyle].SelectionText,
            textColor,
            TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.60F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
    End Sub

    Private Function ResolveTextContentBoundsPx(rBase As SKRect, dpi As Single) As SKRect
        Dim layoutContentBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
        ' Prefers the layout engine's content box, given in logical units, scaled to pixels by
        ' dpi. At dpi 1.5, logical (10,5,110,35) becomes (15,7.5,165,52.5) before the ring inset
        ' is taken off each side.
        If layoutContentBounds.Width > 1.0F AndAlso layoutContentBounds.Height > 1.0F Then
            Dim layoutContentBoundsPx As New SKRect(
                layoutContentBounds.Left * dpi,
                layoutContentBounds.Top * dpi,
                layoutContentBounds.Right * dpi,
                layoutContentBounds.Bottom * dpi)
            Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim inset As Single = Math.Max(0.0F, metrics.RingPathInsetPx)
            Dim textContentBounds As New SKRect(
                layoutContentBoundsPx.Left + inset,
                layoutContentBoundsPx.Top + inset,
                layoutContentBoundsPx.Right - inset,
                layoutContentBoundsPx.Bottom - inset)
            If textContentBounds.Width > 1.0F AndAlso textContentBounds.Height > 1.0F Then
                Return PixelSnap.SnapRectHalf(textContentBounds)
            End If
        End If
        ' Falls back when the layout box is missing or the inset leaves 1 px or less. The base
        ' input content rect then has room kept on the right for the clock icon.
        Return InputLayoutPrimitives.ComputeTextBoundsForRightIcon(
            InputLayoutPrimitives.ComputeInputContentRect(rBase, dpi, False, 0.0F), dpi, 32.0F, 0.0F, 4.0F)
    End Function

    Private Sub DrawClockIcon(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rBase As SKRect, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        Dim textColor = ctx.TextColorTheme
        ' Gray is used when the theme has no text colors; otherwise secondary or disabled text
        ' color, depending on Enabled.
        Dim iconColor As SKColor = If(textColor Is Nothing, SKColors.Gray,
            If(Enabled, textColor.SecondaryText, textColor.DisabledText))

        ' At dpi 1 the icon is 16 px wide and its center sits 22 px left of the right edge (14
        ' inset plus half of 16). The radius is 7.36 px.
        Dim iconSize As Single = 16.0F * dpi
        Dim inset As Single = 14.0F * dpi
        Dim cx = rBase.Right - inset - iconSize * 0.5F
        Dim cy = rBase.MidY
        Dim radius = iconSize * 0.46F

        Using paint As New SKPaint()
            paint.IsAntialias = True
            paint.Style = SKPaintStyle.Stroke
            ' Stroke scales with dpi but never drops below 1 px; at dpi 2 it is 2.9 px.
            paint.StrokeWidth = Math.Max(1.0F, 1.45F * dpi)
            paint.Color = iconColor
            canvas.DrawCircle(cx, cy, radius, paint)
            ' Two hands from the center: one straight up at 55% of the radius, and one toward
            ' lower right.
            canvas.DrawLine(cx, cy, cx, cy - radius * 0.55F, paint)
            canvas.DrawLine(cx, cy, cx + radius * 0.46F, cy + radius * 0.22F, paint)
        End Using
    End Sub
    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        If Not Enabled Then Return

        Dim bounds = GetPixelBounds(ctx)
        Dim isHovered As Boolean = bounds.Contains(ptPx.X, ptPx.Y)
        ' Invalidates only on a hover transition, not on every move inside the control.
        If isHovered <> _hover Then
            _hover = isHovered
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If Not Enabled Then Return False
        ' The button code is compared with the WinForms MouseButtons.Left value; other buttons are
        ' not consumed.
        If button <> MouseButtons.Left Then Return False
        If Not GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y) Then Return False
        ' Focus is taken before toggling, so keyboard input reaches this control while the clock
        ' is open.
        RequestFocus()

        _pressed = True
        _hover = True
        InvalidateVisual()
        ' A press toggles: it closes the clock if it is open, otherwise opens it.
        ToggleClock(ctx)

        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Consumes the release only when the press started on this control.
        If Not _pressed Then Return False
        _pressed = False
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Nothing to reset, so the redraw is skipped.
        If Not _hover AndAlso Not _pressed Then Return
        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        ' CloseClockSafe already clears hover and pressed and redraws, so the reset below would
        ' repeat it.
        If _isClockOpen Then
            CloseClockSafe()
            Return
        End If
        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not Enabled Then Return False
        Select Case keyCode
            Case Keys.Enter, Keys.Space, Keys.Down
                RequestFocus()
                ' Pressed is set only for the toggle call. ToggleClock clears it again on the
                ' opening path, and it is cleared after that in any case.
                _pressed = True
                ToggleClock(ctx)
                _pressed = False
                InvalidateVisual()
                Return True

            Case Keys.Left
                ' Changes the time even while the clock is closed. The result wraps across
                ' midnight and is then clamped, so 23:58 plus 5 gives 00:03 when there is no
                ' range.
                AdjustSelectedTime(-_minuteStep)
                Return True

            Case Keys.Right
                AdjustSelectedTime(_minuteStep)
                Return True

            Case Keys.Up, Keys.PageUp
                ' Up and PageUp both move forward one hour; PageDown moves back one hour. Down
                ' opens the clock instead.
                AdjustSelectedTime(60)
                Return True

            Case Keys.PageDown
                AdjustSelectedTime(-60)
                Return True

            Case Keys.Home
                MoveSelectedTimeToBoundary(True)
                Return True

            Case Keys.End
                MoveSelectedTimeToBoundary(False)
                Return True

            Case Keys.Escape
                ' Escape is consumed only when it closes the clock; otherwise it falls through to
                ' the final False, so parents can handle it.
                If _isClockOpen Then
                    CloseClockSafe()
                    Return True
                End If

            Case Keys.Back, Keys.Delete
                ' Back and Delete clear the time, and they are consumed only when there was a time
                ' to clear.
                If _selectedTime.HasValue Then
                    ClearTime()
                    Return True
                End If
        End Select
        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Private Sub ToggleClock(ctx As DRAVOLIOThemeContext)
        If ctx Is Nothing Then Return
        Dim runtime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse Host Is Nothing OrElse Not Enabled OrElse Not Visible Then Return
        ' Closes only when both the local flag and the runtime agree the float is open. If the
        ' flag is stale, the open path runs and the service is reset first.
        If _isClockOpen AndAlso IsCurrentClockHandleOpen() Then
            CloseClockSafe()
            Return
        End If

        Dim anchor = ResolveClockAnchorBoundsPx(_lastPixelBounds)
        ' With no usable anchor the clock cannot be placed, so nothing opens.
        If anchor.Width <= 1 OrElse anchor.Height <= 1 Then Return
        _popupService.CloseAny()

        ' The flag is set before showing, so the painted state is Focused while the float appears.
        ' The failure paths below undo it.
        _isClockOpen = True
        _pressed = False
        InvalidateVisual()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim popupSize = CalculateClockPopupSizePx(ctx, anchor)
        Dim clockBounds = DropDownPositionPolicy.Calculate(
            anchor,
            popupSize,
            dpi,
            ResolveClockPopupGapPx(ctx, popupSize),
            ResolveSurfaceSizeProvider())
        ' Declared before the clock view so the selection callback can capture the variable. The
        ' variable is assigned just after, before the user can pick anything.
        Dim content As DRAVOLIOFloatControlsContent = Nothing
        ' The clock opens on the working time and gets the current bounds and step, so its choices
        ' match what ClampToRange will accept.
        Dim clockView As New DRAVOLIOTimePickerClockView(Me, ResolveWorkingTimeForOpen(), _minimumTime, _maximumTime, _minuteStep,
            Sub(value)
                ' Uses the public setter, so the choice is wrapped, clamped and raises
                ' SelectedTimeChanged before the float is closed.
                SelectedTime = value
                CompleteClockSelection(content)
            End Sub)
        content = New DRAVOLIOFloatControlsContent(
            "DRAVOLIO.TimePicker.Clock",
            Host,
            Sub() InvalidateVisual())
        content.CloseOnEscape = True
        content.CloseOnOutsidePointer = True
        content.AcceptsKeyboardInput = True
        content.AcceptsTextInput = True
        content.AcceptsPointerInput = True
        content.Add(clockView)

        Try
            _popupService.ShowOwned(Me, content, NormalizeClockFloatBoundsPx(clockBounds))
            ' Show can return without an open float, for example when the runtime or bounds are
            ' unusable. Local state is then rolled back instead of staying "open".
            If Not IsCurrentClockHandleOpen() Then
                _popupService.CloseAny()
                _isClockOpen = False
                ResetInputAll()
                InvalidateVisual()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.ToggleClock.ShowOwned")
            _isClockOpen = False
            ResetInputAll()
            InvalidateVisual()
        End Try
    End Sub

    Private Sub CompleteClockSelection(content As DRAVOLIOFloatControlsContent)
        ' The flag is cleared before the session closes, so the OnClosed callback that follows
        ' finds nothing left to tidy.
        _isClockOpen = False
        ResetInputAll()
        Try
            If content IsNot Nothing AndAlso content.Session IsNot Nothing Then
                ' Closes with reason Accepted, which distinguishes a confirmed pick from the
                ' Programmatic close that the service callback uses.
                content.Session.Close(DRAVOLIOFloatCloseReason.Accepted)
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.CompleteClockSelection.SessionClose")
        End Try
        If _popupService IsNot Nothing Then _popupService.CloseIfOwnedBy(Me)
        InvalidateVisual()
    End Sub

    Private Sub CloseClockSafe()
        ' Both signals are read before the flag is cleared. This way a float the service still
        ' holds is closed even when the local flag was already false.
        Dim flagWasOpen As Boolean = _isClockOpen
        Dim serviceWasOpen As Boolean = _popupService IsNot Nothing AndAlso (_popupService.CurrentHandle IsNot Nothing OrElse _popupService.CurrentContent IsNot Nothing)
        _isClockOpen = False
        ResetInputAll()
        If flagWasOpen OrElse serviceWasOpen Then
            ' Limited to a float owned by this control, so another control's pop-up in the same
            ' service is not touched.
            _popupService.CloseIfOwnedBy(Me)
        End If
        InvalidateVisual()
    End Sub

    Private Function ShowClockFloat(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
        Dim runtime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse content Is Nothing Then Return Nothing
        ' Bounds are normalized again here, because the service may pass bounds that did not come
        ' from ToggleClock.
        boundsPx = NormalizeClockFloatBoundsPx(boundsPx)
        If boundsPx.Width <= 1 OrElse boundsPx.Height <= 1 Then Return Nothing
        If String.IsNullOrWhiteSpace(ownerKey) Then ownerKey = "DRAVOLIO.TimePicker.Clock"

        ' Uses a fixed float key with a close-same-owner policy, so a second show from the same
        ' owner replaces the first float rather than stacking.
        Dim request As New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.TimePicker.Clock",
            .OwnerKey = ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = ResolveClockAnchorBoundsPx(boundsPx),
            .InitialBoundsPx = boundsPx,
            .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs) If Not IsCurrentClockHandleOpen() Then CloseClockSafe()
        }
        Return runtime.Show(request)
    End Function

    Private Sub CloseClockIfOpenForPolicyChange()
        If Not _isClockOpen Then Return
        CloseClockSafe()
    End Sub

    Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
        ' An explicitly assigned runtime takes priority over one supplied by the bound runtime
        ' services.
        If _floatRuntime IsNot Nothing Then Return _floatRuntime
        If _runtimeServices IsNot Nothing Then Return _runtimeServices.TryGetFloatRuntime()
        Return Nothing
    End Function

    Private Function IsCurrentClockHandleOpen() As Boolean
        Dim runtime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse _popupService Is Nothing OrElse _popupService.CurrentHandle Is Nothing Then
            Return False
        End If
        Try
            ' A throwing runtime counts as closed, so callers fall back to closing and resetting.
            Return runtime.IsOpen(_popupService.CurrentHandle)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.VerifyClockHandle")
            Return False
        End Try
    End Function

    Private Sub SetSelectedTimeInternal(value As TimeSpan?, raiseChanged As Boolean)
        ' Wraps the value into one day, then clamps it into the bounds, before the equality check,
        ' so setting an equivalent time raises no event.
        Dim normalized = NormalizeNullableTime(value, _minuteStep)
        If normalized.HasValue Then normalized = New TimeSpan?(ClampToRange(normalized.Value))
        If NullableTimesEqual(_selectedTime, normalized) Then Return
        _selectedTime = normalized
        ' The displayed text changes with the value, and with it the measured width.
        InvalidateLayoutSlotInternal()
        InvalidateVisual()
        If raiseChanged Then RaiseSelectedTimeChangedSafe()
    End Sub

    Private Sub AdjustSelectedTime(deltaMinutes As Integer)
        ' With no selection, stepping starts from the working time: now if allowed, otherwise a
        ' bound.
        Dim current = If(_selectedTime, ResolveWorkingTimeForOpen())
        SetSelectedTimeInternal(ClampToRange(NormalizeTime(current.Add(TimeSpan.FromMinutes(deltaMinutes)), _minuteStep)), True)
    End Sub

    Private Sub MoveSelectedTimeToBoundary(preferMinimum As Boolean)
        Dim candidate As TimeSpan
        If preferMinimum AndAlso _minimumTime.HasValue Then
            candidate = _minimumTime.Value
        ElseIf Not preferMinimum AndAlso _maximumTime.HasValue Then
            candidate = _maximumTime.Value
        Else
            ' When the requested bound is not set, the working time is used, so Home with no
            ' minimum selects the current time if it is allowed.
            candidate = ResolveWorkingTimeForOpen()
        End If
        SetSelectedTimeInternal(ClampToRange(candidate), True)
    End Sub

    Private Function ResolveInteractionState() As DRAVOLIOInteractionState
        ' Order sets priority: disabled, then pressed, then open clock or keyboard focus (both
        ' Focused), then hover.
        If Not Enabled Then Return DRAVOLIOInteractionState.Disabled
        If _pressed Then Return DRAVOLIOInteractionState.Pressed
        If _isClockOpen Then Return DRAVOLIOInteractionState.Focused
        If HasKeyboardFocus Then Return DRAVOLIOInteractionState.Focused
        If _hover Then Return DRAVOLIOInteractionState.Hovered
        Return DRAVOLIOInteractionState.Enabled
    End Function

    Private Function ResolveWorkingTimeForOpen() As TimeSpan
        If _selectedTime.HasValue Then Return _selectedTime.Value
        Dim current = ResolveCurrentTimeOfDay()
        ' Otherwise falls back to the minimum, then the maximum. If now is disallowed and there is
        ' no minimum, it must be above the maximum, so the maximum is used.
        If IsTimeAllowed(current) Then Return current
        If _minimumTime.HasValue Then Return _minimumTime.Value
        If _maximumTime.HasValue Then Return _maximumTime.Value
        Return current
    End Function

    Private Sub ResetInputAll()
        _hover = False
        _pressed = False
    End Sub

    Private Function IsTimeAllowed(value As TimeSpan) As Boolean
        Dim normalized = NormalizeTime(value, _minuteStep)
        If _minimumTime.HasValue AndAlso normalized < _minimumTime.Value Then Return False
        If _maximumTime.HasValue AndAlso normalized > _maximumTime.Value Then Return False
        Return True
    End Function

    Friend Function ClampToRange(value As TimeSpan) As TimeSpan
        ' Bounds are checked minimum first. The setters keep min ≤ max, so the result lies inside
        ' the range. With 08:00..17:00, an input of 18:30 becomes 17:00.
        Dim result = NormalizeTime(value, _minuteStep)
        If _minimumTime.HasValue AndAlso result < _minimumTime.Value Then result = _minimumTime.Value
        If _maximumTime.HasValue AndAlso result > _maximumTime.Value Then result = _maximumTime.Value
        Return result
    End Function

    Private Function ResolveSurfaceSizeProvider() As Func(Of SKSizeI)
        ' Hands the positioning policy a delegate, so the surface size is read when placement is
        ' calculated rather than fixed now.
        Return AddressOf ResolveSurfaceSizePx
    End Function

    Private Function ResolveSurfaceSizePx() As SKSizeI
        If SurfaceSizeProvider IsNot Nothing Then
            Try
                Dim explicitSize = SurfaceSizeProvider.Invoke()
                ' A provider result of 1 px or less, or one that throws, is ignored, and runtime
                ' services are tried next.
                If explicitSize.Width > 1 AndAlso explicitSize.Height > 1 Then Return explicitSize
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.SurfaceSizeProvider")
            End Try
        End If
        If _runtimeServices IsNot Nothing Then
            Return _runtimeServices.TryGetSurfaceSizePx()
        End If
        Return SKSizeI.Empty
    End Function

    Private Function CalculateClockPopupSizePx(ctx As DRAVOLIOThemeContext, anchorBoundsPx As SKRect) As SKSize
        Dim dpi As Single = PixelSnap.SafeDpi(If(ctx IsNot Nothing, ctx.Dpi, 1.0F))
        ' The plan is built against a box at least as wide as the field and 292 by 254 at this
        ' dpi.
        Dim planBounds As New SKRect(0.0F, 0.0F, Math.Max(anchorBoundsPx.Width, 292.0F * dpi), 254.0F * dpi)
        Dim plan As DRAVOLIOTimePickerClockLayoutPlan = DRAVOLIOTimePickerClockLayoutPlan.Create(ctx, planBounds, SizeIntent)
        Dim profile As DRAVOLIOResponsiveLayoutProfile = plan.ResponsiveProfile
        ' The popup is never narrower than the anchor field, so it covers at least the field's
        ' width.
        Dim popupWidth As Single = Math.Max(profile.ContentDipToPx(248.0F), Math.Max(anchorBoundsPx.Width, profile.ContentDipToPx(292.0F)))
        Dim popupHeight As Single = profile.ContentDipToPx(254.0F)
        If plan.IsCollapsed Then
            ' A collapsed plan caps the height, giving a shorter popup in tight layouts.
            popupHeight = Math.Min(popupHeight, profile.ContentDipToPx(208.28F))
        End If
        Return New SKSize(Math.Max(1.0F, popupWidth), Math.Max(1.0F, popupHeight))
    End Function

    Private Function ResolveClockPopupGapPx(ctx As DRAVOLIOThemeContext, popupSizePx As SKSize) As Single
        Dim measureBounds As New SKRect(0.0F, 0.0F, Math.Max(1.0F, popupSizePx.Width), Math.Max(1.0F, popupSizePx.Height))
        ' Uses the same responsive thresholds as the clock layout, so the gap scales with the
        ' popup's profile.
        Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, measureBounds, SizeIntent, DRAVOLIOTimePickerClockLayoutPlan.Thresholds)
        Return Math.Max(1.0F, profile.GapDipToPx(6.0F))
    End Function

    Private Function ResolveClockAnchorBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim dpi As Single = 1.0F
        If Host IsNot Nothing Then
            Try
                ' A Host whose Dpi read throws falls back to dpi 1 instead of stopping the open.
                dpi = PixelSnap.SafeDpi(Host.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTimePicker.ResolveAnchorDpi")
                dpi = 1.0F
            End Try
        End If
        Dim anchorBounds As SKRect = GetLayoutFloatAnchorBoundsPxInternal(dpi)
        ' Order of preference: layout-provided float anchor, then the last painted bounds, then
        ' the caller's fallback.
        If anchorBounds.Width > 1.0F AndAlso anchorBounds.Height > 1.0F Then Return anchorBounds
        If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then Return _lastPixelBounds
        Return fallbackBoundsPx
    End Function

    Private Function NormalizeClockFloatBoundsPx(boundsPx As SKRect) As SKRect
        If boundsPx.IsEmpty Then Return SKRect.Empty
        ' Reorders edges, so an inverted rectangle is accepted and any non-finite edge rejects the
        ' whole rectangle.
        Dim leftPx As Single = Math.Min(boundsPx.Left, boundsPx.Right)
        Dim topPx As Single = Math.Min(boundsPx.Top, boundsPx.Bottom)
        Dim rightPx As Single = Math.Max(boundsPx.Left, boundsPx.Right)
        Dim bottomPx As Single = Math.Max(boundsPx.Top, boundsPx.Bottom)
        If Single.IsNaN(leftPx) OrElse Single.IsInfinity(leftPx) Then Return SKRect.Empty
        If Single.IsNaN(topPx) OrElse Single.IsInfinity(topPx) Then Return SKRect.Empty
        If Single.IsNaN(rightPx) OrElse Single.IsInfinity(rightPx) Then Return SKRect.Empty
        If Single.IsNaN(bottomPx) OrElse Single.IsInfinity(bottomPx) Then Return SKRect.Empty

        Dim normalized As New SKRect(leftPx, topPx, rightPx, bottomPx)
        If normalized.Width <= 1.0F OrElse normalized.Height <= 1.0F Then Return SKRect.Empty

        Dim available As SKRect = ResolveAvailableBoundsPx(normalized)
        If available.Width <= 1.0F OrElse available.Height <= 1.0F Then
            Return PixelSnap.SnapRectHalf(normalized)
        End If

        ' Shrinks to fit first, then shifts inside the available area. With available 0,0,800,600
        ' and bounds 700,500,992,754, x becomes 508 and y becomes 346, keeping 292x254.
        Dim clampedWidth As Single = Math.Min(normalized.Width, available.Width)
        Dim clampedHeight As Single = Math.Min(normalized.Height, available.Height)
        Dim x As Single = normalized.Left
        Dim y As Single = normalized.Top
        If x < available.Left Then x = available.Left
        If y < available.Top Then y = available.Top
        If x + clampedWidth > available.Right Then x = available.Right - clampedWidth
        If y + clampedHeight > available.Bottom Then y = available.Bottom - clampedHeight
        Return PixelSnap.SnapRectHalf(New SKRect(x, y, x + clampedWidth, y + clampedHeight))
    End Function

    Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim surfaceSize As SKSizeI = ResolveSurfaceSizePx()
        If surfaceSize.Width > 1 AndAlso surfaceSize.Height > 1 Then
            Return New SKRect(0.0F, 0.0F, CSng(surfaceSize.Width), CSng(surfaceSize.Height))
        End If
        ' Without a known surface, the area is taken to reach 4 px past the bounds' right and
        ' bottom. For bounds 10,20,110,70 that gives 0,0,114,74.
        Return New SKRect(0.0F, 0.0F,
            Math.Max(fallbackBoundsPx.Right + 4.0F, fallbackBoundsPx.Width),
            Math.Max(fallbackBoundsPx.Bottom + 4.0F, fallbackBoundsPx.Height))
    End Function

    Friend Shared Function NormalizeNullableTime(value As TimeSpan?, minuteStep As Integer) As TimeSpan?
        If Not value.HasValue Then Return Nothing
        Return New TimeSpan?(NormalizeTime(value.Value, minuteStep))
    End Function

    Friend Shared Function NormalizeTime(value As TimeSpan, minuteStep As Integer) As TimeSpan
        ' The value's whole minutes decide the result; the step only passes through
        ' NormalizeMinuteStep.
        Dim safeStep As Integer = NormalizeMinuteStep(minuteStep)
        Dim dayMinutes As Integer = 1440
        ' Floors to whole minutes and wraps into 0..1439 even for negative values. For -30
        ' minutes: -30 Mod 1440 is -30, plus 1440 gives 1410, which is 23:30. A value of 25:10
        ' becomes 01:10.
        Return TimeSpan.FromMinutes((CInt(Math.Floor(value.TotalMinutes)) Mod dayMinutes + dayMinutes) Mod dayMinutes)
    End Function

    Friend Shared Function ResolveCurrentTimeOfDay() As TimeSpan
        Return NormalizeTime(DRAVOLIOInteractionClock.LocalNow().TimeOfDay, 1)
    End Function

    Friend Shared Function NormalizeMinuteStep(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 60 Then Return 60
        Return value
    End Function

    Friend Shared Function TryParseTimeText(text As String, culture As CultureInfo, ByRef value As TimeSpan) As Boolean
        value = TimeSpan.Zero
        Dim input As String = (If(text, String.Empty)).Trim()
        If input.Length = 0 Then Return False

        Dim formatProvider As CultureInfo = If(culture, CultureInfo.CurrentCulture)

        Dim parsed As TimeSpan
        ' Tries a duration first. "1.02:00" reads as one day and two hours and then wraps to
        ' 02:00. Text with AM/PM fails here and goes on to the DateTime parse, so "2:30 PM" yields
        ' 14:30.
        If TimeSpan.TryParse(input, formatProvider, parsed) Then
            value = NormalizeTime(parsed, 1)
            Return True
        End If

        Dim parsedDateTime As DateTime
        If DateTime.TryParse(input, formatProvider, DateTimeStyles.AllowWhiteSpaces, parsedDateTime) Then
            value = NormalizeTime(parsedDateTime.TimeOfDay, 1)
            Return True
        End If

        Return False
    End Function

    Friend Shared Function FormatTime(value As TimeSpan) As String
        Dim normalized As TimeSpan = NormalizeTime(value, 1)
        ' Adds the time to today only so the culture's short-time pattern ("t") can format it. For
        ' example, 14:05 shows as "2:05 PM" in en-US and "14:05" in de-DE.
        Dim displayValue As DateTime = DateTime.Today.Add(normalized)
        Return displayValue.ToString("t", CultureInfo.CurrentCulture)
    End Function

    Private Shared Function NullableTimesEqual(a As TimeSpan?, b As TimeSpan?) As Boolean
        ' Two nulls count as equal, and null never equals a value.
        If a.HasValue <> b.HasValue Then Return False
        If Not a.HasValue Then Return True
        Return a.Value = b.Value
    End Function

    Private Sub RaiseSelectedTimeChangedSafe()
        Try
            ' A throwing handler is swallowed after the new time has already been stored, so the
            ' setter still completes.
            RaiseEvent SelectedTimeChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTimePicker.SelectedTimeChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub
End Class
End Namespace
