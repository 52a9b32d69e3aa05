' Implements a date-picker control: it draws a trigger surface showing the selected date or a
' placeholder, and it opens a calendar popup through a float runtime. The selection and the
' optional minimum and maximum are stored as date-only values. The selection is only assigned in
' SetSelectedDateInternal, which clamps it into the range, moves the display month and can raise
' SelectedDateChanged. Mouse and keyboard handlers either toggle the popup or step the date.
' ToggleCalendar builds a calendar view, wraps it in float content and hands it to a
' DropDownService whose three delegates call back into ResolveFloatRuntime and ShowCalendarFloat.
' _isCalendarOpen tracks the popup and is checked against the runtime handle, and
' CloseCalendarSafe is the one teardown path used when the runtime, services, range or focus
' change.
Imports System.Globalization
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

''' <summary>
''' Takes part in layout through the intrinsic-size and semantic-bounds interfaces, and receives its
''' float runtime either directly or from bound control runtime services.
''' </summary>
Public NotInheritable Class DRAVOLIODatePicker
    Inherits DRAVOLIOControlBase
    Implements IMASControlRuntimeServicesConsumer
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutSemanticBoundsProvider

    ''' <summary>
    ''' Raised by the SelectedDate setter, keyboard stepping, Home/End and a pick in the calendar,
    ''' and only when the clamped value really differs. It is not raised when a range change
    ''' silently re-clamps the selection.
    ''' </summary>
    Public Event SelectedDateChanged As EventHandler

    ''' <summary>
    ''' Resolved once for the type and shared by every instance. Render asserts it is consumable and
    ''' passes it to the shadow, surface and overlay painters.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODatePicker))

    Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' Created in the constructor with delegates into this control, so the service itself never
    ''' holds a runtime reference.
    ''' </summary>
    Private ReadOnly _popupService As DropDownService

    ''' <summary>
    ''' When set, this is always a date without a time part and lies within the minimum and maximum.
    ''' </summary>
    Private _selectedDate As Date?
    Private _minimumDate As Date?
    Private _maximumDate As Date?
    Private _placeholder As String = "Select date..."
    ''' <summary>
    ''' Always the first day of a month. It follows the selection and the calendar's month
    ''' navigation.
    ''' </summary>
    Private _displayMonth As Date = FirstOfMonth(Date.Today)

    Private _hover As Boolean
    Private _pressed As Boolean
    Private _isCalendarOpen As Boolean
    ''' <summary>
    ''' The snapped base rectangle from the last successful Render. The popup anchor falls back to
    ''' it when layout anchor bounds are missing or degenerate.
    ''' </summary>
    Private _lastPixelBounds As SKRect

    ''' <summary>
    ''' A directly assigned runtime takes precedence over the one offered by _runtimeServices.
    ''' </summary>
    Private _floatRuntime As DRAVOLIOFloatRuntime
    Private _runtimeServices As DRAVOLIOControlRuntimeServices

    ''' <summary>
    ''' The three delegates let the popup service ask whether a handle is open, close a handle and
    ''' show new content. The first two resolve the runtime at call time and report False when it is
    ''' missing or throws, so a broken runtime reads as "not open" or "not closed".
    ''' </summary>
    Public Sub New()
        _popupService = New DropDownService(
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If runtime Is Nothing OrElse handle Is Nothing Then Return False

                Try
                    Return runtime.IsOpen(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                        "DRAVOLIODatePicker.IsCalendarOpen",
                        ".ctor",
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.vb",
                        84)
                    Return False
                End Try
            End Function,
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If runtime Is Nothing OrElse handle Is Nothing Then Return False

                Try
                    Return runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                        "DRAVOLIODatePicker.CloseCalendarFloat",
                        ".ctor",
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.vb",
                        96)
                    Return False
                End Try
            End Function,
            Function(ownerKey As String,
                     content As IMASFloatContent,
                     boundsPx As SKRect) As DRAVOLIOFloatHandle
                ' Returns Nothing when there is no runtime or content, or when the normalized
                ' bounds are 1px or less, so the service gets no handle.
                Return ShowCalendarFloat(ownerKey, content, boundsPx)
            End Function)
    End Sub

    Public Shared Function Create() As DRAVOLIODatePicker
        Return New DRAVOLIODatePicker()
    End Function

    Friend Shared Function [Default]() As DRAVOLIODatePicker
        Return Create()
    End Function

    Friend Property FloatRuntime As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
        Set(value As DRAVOLIOFloatRuntime)
            ' Assigning the same instance again is a no-op and does not close an open popup.
            If ReferenceEquals(_floatRuntime, value) Then Return

            ' The close delegate resolves the runtime when it runs, so closing before the swap
            ' sends the close to the runtime that showed the popup.
            CloseCalendarSafe()
            _floatRuntime = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Consulted first for the surface size. A result of 1px or less in either dimension falls
    ''' through to the runtime services.
    ''' </summary>
    Friend Property SurfaceSizeProvider As Func(Of SKSizeI)

    Public Property SelectedDate As Date?
        Get
            Return _selectedDate
        End Get
        Set(value As Date?)
            ' The value is stripped of its time and clamped before it is compared, so setting an
            ' out-of-range date stores the nearest bound.
            SetSelectedDateInternal(value, raiseChanged:=True)
        End Set
    End Property

    Public Property MinimumDate As Date?
        Get
            Return _minimumDate
        End Get
        Set(value As Date?)
            ' If a raised minimum passes the current maximum, the maximum is dragged up to it. For
            ' example, with a maximum of 10 March, setting the minimum to 15 March leaves both at
            ' 15 March.
            Dim normalized As Date? = NormalizeNullableDate(value)
            If NullableDatesEqual(_minimumDate, normalized) Then Return

            _minimumDate = normalized
            If _maximumDate.HasValue AndAlso _minimumDate.HasValue AndAlso _maximumDate.Value < _minimumDate.Value Then
                _maximumDate = _minimumDate
            End If

            ' Re-applies the current selection so it is clamped into the new range without raising
            ' the event. For example, 1 March becomes 5 March silently when the minimum becomes 5
            ' March.
            SetSelectedDateInternal(_selectedDate, raiseChanged:=False)
            ' An open calendar view was built with the old range values, so it is closed rather
            ' than left stale.
            CloseCalendarIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property MaximumDate As Date?
        Get
            Return _maximumDate
        End Get
        Set(value As Date?)
            Dim normalized As Date? = NormalizeNullableDate(value)
            If NullableDatesEqual(_maximumDate, normalized) Then Return

            _maximumDate = normalized
            ' Mirrors the minimum setter: a maximum lowered below the minimum drags the minimum
            ' down to it.
            If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _maximumDate.Value < _minimumDate.Value Then
                _minimumDate = _maximumDate
            End If

            SetSelectedDateInternal(_selectedDate, raiseChanged:=False)
            CloseCalendarIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property Placeholder As String
        Get
            Return _placeholder
        End Get
        Set(value As String)
            ' Null, empty or whitespace-only input falls back to the default prompt, so the
            ' placeholder is never blank.
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then normalized = "Select date..."

            If String.Equals(_placeholder, normalized, StringComparison.Ordinal) Then Return
            _placeholder = normalized
            ' The placeholder width drives intrinsic measurement when no date is selected, so the
            ' layout slot must be re-measured.
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            If Not _selectedDate.HasValue Then Return String.Empty
            ' Uses the current culture's short date pattern. The empty result when nothing is
            ' selected is what makes measuring and drawing fall back to the placeholder.
            Return _selectedDate.Value.ToString("d", CultureInfo.CurrentCulture)
        End Get
    End Property

    Public Function WithSelectedDate(value As Date) As DRAVOLIODatePicker
        ' Goes through the public setter, so the value is clamped and the change event may fire.
        SelectedDate = value
        Return Me
    End Function

    Public Function ClearDate() As DRAVOLIODatePicker
        SelectedDate = Nothing
        Return Me
    End Function

    ''' <summary>
    ''' Writes both fields directly instead of through the setters. A reversed pair is swapped
    ''' rather than collapsed, so (20 March, 10 March) becomes minimum 10 March and maximum 20
    ''' March.
    ''' </summary>
    Public Function WithDateRange(minimumDate As Date?, maximumDate As Date?) As DRAVOLIODatePicker
        _minimumDate = NormalizeNullableDate(minimumDate)
        _maximumDate = NormalizeNullableDate(maximumDate)

        If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
            Dim oldMinimum As Date = _minimumDate.Value
            _minimumDate = _maximumDate
            _maximumDate = oldMinimum
        End If

        ' Same silent re-clamp and popup close as in the individual range setters.
        SetSelectedDateInternal(_selectedDate, raiseChanged:=False)
        CloseCalendarIfOpenForPolicyChange()
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithPlaceholder(value As String) As DRAVOLIODatePicker
        Placeholder = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODatePicker
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function SetBounds(bounds As SKRect) As DRAVOLIODatePicker
        ' The bounds are in logical layout units; Render later works in pixels.
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIODatePicker
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single,
                               y As Single,
                               width As Single,
                               height As Single) As DRAVOLIODatePicker
        ' A negative width or height is treated as zero, so the rectangle is never inverted. For
        ' example, a width of -5 gives Right equal to x.
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height)))
        Return Me
    End Function

    Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIODatePicker
        FloatRuntime = runtime
        Return Me
    End Function

    Friend Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIODatePicker
        SurfaceSizeProvider = provider
        Return Me
    End Function

    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        ' Rebinding the same services is a no-op. Otherwise the popup is closed first, because the
        ' runtime may be coming from the old services.
        If ReferenceEquals(_runtimeServices, services) Then Return

        CloseCalendarSafe()
        _runtimeServices = services
        InvalidateVisual()
    End Sub

    Friend Function GetPreferredLayoutSize(
            context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Preferred and minimum sizes both come from one intrinsic measurement under the current
        ' SizeIntent. This method picks the desired part and the next one picks the minimum.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(
            context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(
            context As DRAVOLIOSizeContext,
            intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Measures the same string Render will draw: the formatted date, or the placeholder when
        ' none is selected.
        Dim probeText As String = If(String.IsNullOrEmpty(DisplayText), _placeholder, DisplayText)
        ' Text width is measured on an unbounded line in the SelectionText style and then turned
        ' into a combo-box-like desired size. The maximum is left unbounded in both directions.
        Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(
            MeasureIntrinsicText(safeContext, probeText))
        Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
        Dim chrome As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset()

        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            minimum,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            safeContext,
            False,
            False,
            chrome,
            DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, safeContext.Density),
            False)
    End Function

    Friend Function ResolveLayoutSemanticBounds(
            outerBounds As SKRect,
            sizeResult As DRAVOLIOSizeResult,
            defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
        ' Only the default slot decides the semantic bounds; the outer bounds and size result are
        ' not consulted.
        Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInputPopupTriggerSurface(defaultSlot)
    End Function

    Private Shared Function MeasureIntrinsicText(context As DRAVOLIOSizeContext, text As String) As Single
        ' A null context measures without an integration context and null text as empty. A
        ' negative width is reported as zero.
        Dim measure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            If(context Is Nothing, Nothing, context.IntegrationContext),
            If(text, String.Empty),
            DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
            Single.PositiveInfinity,
            False)
        Return Math.Max(0F, measure.Size.Width)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing layout context still yields a usable size context from the default metrics.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As DRAVOLIOThemeContext,
                                   pixelBounds As SKRect)
        ' Cheap null and size checks come first, so the contract assertion and theme lookups only
        ' run for a drawable area larger than 1px.
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If pixelBounds.Width <= 1F OrElse pixelBounds.Height <= 1F Then Return

        _contract.AssertConsumable()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim app As IMASAppTheme = ctx.Theme
        If app Is Nothing Then Return

        Dim foundation As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(app).Surface
        If foundation Is Nothing Then Return

        Dim interactionMetrics As DRAVOLIOSurfaceInteractionRing.Metrics =
            DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
        ' The base rectangle is snapped with the interaction-ring metrics and re-checked, because
        ' snapping can shrink it to 1px or less.
        Dim rBase As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, interactionMetrics)
        If rBase.Width <= 1F OrElse rBase.Height <= 1F Then Return

        ' Stored only after validation, so the popup anchor fallback is always the last rectangle
        ' actually drawn.
        _lastPixelBounds = rBase

        ' Disabled controls are drawn flat, without the layered shadow. The later calls paint over
        ' earlier ones: surface, then overlay, icon and text.
        If Enabled Then
            _shadowPainter.DrawLayeredShadow(canvas, rBase, _contract, dpi, foundation)
        End If

        _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)
        DrawInteractionOverlay(canvas, app, rBase, dpi)
        DrawCalendarIcon(canvas, ctx, rBase, dpi)
        DrawText(canvas, ctx, rBase, dpi)
    End Sub

    Private Sub DrawInteractionOverlay(canvas As SKCanvas,
                                       app As IMASAppTheme,
                                       rBase As SKRect,
                                       dpi As Single)
        If canvas Is Nothing OrElse app Is Nothing Then Return

        Dim interactionState As DRAVOLIOInteractionState = ResolveInteractionState()
        ' The plain Enabled state draws no overlay. Disabled, pressed, focused and hovered states
        ' build a spec, which may still turn both fill and ring off.
        If interactionState = DRAVOLIOInteractionState.Enabled Then Return

        Dim overlay As DRAVOLIOVisualInteractionOverlaySpec =
            DRAVOLIOInteractionResolver.Build(_contract, interactionState, app, DRAVOLIOVisualInteractionIntent.Normal)
        If Not overlay.FillEnabled AndAlso Not overlay.RingEnabled Then Return

        DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, rBase, _contract, overlay, dpi, -1F, -1F, -1F, -1F)
    End Sub

    Private Sub DrawText(canvas As SKCanvas,
                         ctx As DRAVOLIOThemeContext,
                         rBase As SKRect,
                         dpi As Single)
        ' Without an input theme no text is drawn, while the surface and icon still are.
        Dim inputTheme As IMASInputTheme = ctx.InputTheme
        If inputTheme Is Nothing Then Return

        Dim currentText As String = DisplayText
        Dim text As String = If(String.IsNullOrEmpty(currentText), _placeholder, currentText)
        ' The color resolver receives the real display text, which is empty when nothing is
        ' selected, rather than the drawn string, so it can tell a placeholder from a value.
        Dim color As SKColor = TypographyTextPrimitives.ResolveInputLikeTextColor(
            inputTheme,
            Not Enabled,
            currentText)
        Dim contentBounds As SKRect = ResolveTextContentBoundsPx(rBase, dpi)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            text,
            contentBounds,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
            color,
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
    ''' The preferred path scales the layout content bounds by dpi and insets them by the ring path
    ''' inset on every side. For example, content 10,5–110,35 at dpi 1.5 becomes 15,7.5–165,52.5,
    ''' and with an inset of 2 it becomes 17,9.5–163,50.5. If either step is 1px or less, the text
    ''' box is derived from rBase with 32 reserved for the right-hand icon.
    ''' </summary>
    Private Function ResolveTextContentBoundsPx(rBase As SKRect,
                                                dpi As Single) As SKRect
        Dim layoutContentBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
        If layoutContentBounds.Width > 1F AndAlso layoutContentBounds.Height > 1F Then
            Dim contentPixelBounds As SKRect =
        New SKRect(layoutContentBounds.Left * dpi,
                   layoutContentBounds.Top * dpi,
                   layoutContentBounds.Right * dpi,
                   layoutContentBounds.Bottom * dpi)

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics =
                DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
            ' A negative inset is treated as zero, so the visible box never grows past the content
            ' bounds.
            Dim ringInset As Single = Math.Max(0F, metrics.RingPathInsetPx)
            Dim visibleBounds As SKRect =
        New SKRect(contentPixelBounds.Left + ringInset,
                   contentPixelBounds.Top + ringInset,
                   contentPixelBounds.Right - ringInset,
                   contentPixelBounds.Bottom - ringInset)

            If visibleBounds.Width > 1F AndAlso visibleBounds.Height > 1F Then
                Return PixelSnap.SnapRectHalf(visibleBounds)
            End If
        End If

        Dim inputContent As SKRect =
            InputLayoutPrimitives.ComputeInputContentRect(rBase, dpi, False, 0F)

        Return InputLayoutPrimitives.ComputeTextBoundsForRightIcon(inputContent, dpi, 32F, 0F, 4F)
    End Function

    Private Sub DrawCalendarIcon(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 rBase As SKRect,
                                 dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return

        Dim textTheme As IMASTextColorTheme = ctx.TextColorTheme
        ' Without a text color theme the icon is gray. Otherwise it uses secondary text when
        ' enabled and disabled text when not.
        Dim iconColor As SKColor = If(textTheme Is Nothing,
                                      SKColors.Gray,
                                      If(Enabled, textTheme.SecondaryText, textTheme.DisabledText))

        ' The icon is a 15×16 box in logical units, placed 14 units from the right edge and
        ' centered vertically. For example, at dpi 2 with rBase.Right 400 and MidY 40, it is
        ' 30×32px with left 400−28−30=342 and top 24, before snapping.
        Dim iconWidth As Single = 15F * dpi
        Dim iconHeight As Single = 16F * dpi
        Dim iconRightPadding As Single = 14F * dpi
        Dim iconLeft As Single = rBase.Right - iconRightPadding - iconWidth
        Dim iconTop As Single = rBase.MidY - iconHeight * 0.5F
        Dim iconRect As SKRect =
            PixelSnap.SnapRectHalf(
                New SKRect(iconLeft,
                           iconTop,
                           iconLeft + iconWidth,
                           iconTop + iconHeight))

        ' The corner radius and stroke width have pixel floors, so the icon stays visible at low
        ' dpi.
        Dim cornerRadius As Single = Math.Max(2F, 3F * dpi)

        Using paint As New SKPaint()
            paint.IsAntialias = True
            paint.Style = SKPaintStyle.Stroke
            paint.StrokeWidth = Math.Max(1F, 1.45F * dpi)
            paint.Color = iconColor

            canvas.DrawRoundRect(iconRect, cornerRadius, cornerRadius, paint)

            ' The header rule sits 4.2 units below the top of the box.
            Dim headerY As Single = iconRect.Top + 4.2F * dpi
            canvas.DrawLine(iconRect.Left, headerY, iconRect.Right, headerY, paint)

            ' Two binding posts, each 4.2 units in from a side, run from 2 units above the box to
            ' 2.5 units inside it.
            canvas.DrawLine(
                iconRect.Left + 4.2F * dpi,
                iconRect.Top - 2F * dpi,
                iconRect.Left + 4.2F * dpi,
                iconRect.Top + 2.5F * dpi,
                paint)
            canvas.DrawLine(
                iconRect.Right - 4.2F * dpi,
                iconRect.Top - 2F * dpi,
                iconRect.Right - 4.2F * dpi,
                iconRect.Top + 2.5F * dpi,
                paint)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        ' Hover is tracked only while enabled. The hit test uses GetPixelBounds rather than the
        ' snapped render rectangle.
        If Not Enabled Then Return

        Dim hover As Boolean = GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y)
        ' Redraws only when hover actually flips, not on every move.
        If hover = _hover Then Return

        _hover = hover
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext,
                                             ptPx As SKPoint,
                                             button As Integer) As Boolean
        ' Only a left-button press inside the bounds is handled. Anything else returns False so
        ' the host can route it elsewhere.
        If Not Enabled Then Return False
        If button <> CInt(Windows.Forms.MouseButtons.Left) Then Return False
        If Not GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y) Then Return False

        RequestFocus()
        _pressed = True
        _hover = True
        InvalidateVisual()

        ' The popup toggles on press, not release. When ToggleCalendar opens the popup it clears
        ' _pressed, so the matching mouse-up is then not consumed here.
        ToggleCalendar(ctx)
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext,
                                           ptPx As SKPoint,
                                           button As Integer) As Boolean
        ' Mouse-up is consumed only when a press from this control is still pending. It never
        ' toggles the popup.
        If Not _pressed Then Return False

        _pressed = False
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Redraws only when there was hover or press state to clear.
        If _hover OrElse _pressed Then
            _hover = False
            _pressed = False
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ' A cancelled pointer sequence clears both flags unconditionally.
        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        ' With the popup open, CloseCalendarSafe already clears hover and press and redraws, so
        ' nothing else is needed.
        If _isCalendarOpen Then
            CloseCalendarSafe()
            Return
        End If

        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Windows.Forms.Keys) As Boolean
        ' A disabled control handles no keys, so every key reaches the host.
        If Not Enabled Then Return False

        Select Case keyCode
            ' The pressed flag is held around the toggle for the interaction state and is cleared
            ' afterwards whether the popup opened or closed.
            Case Windows.Forms.Keys.Enter, Windows.Forms.Keys.Space, Windows.Forms.Keys.Down
                RequestFocus()
                _pressed = True
                ToggleCalendar(ctx)
                _pressed = False
                InvalidateVisual()
                Return True

            Case Windows.Forms.Keys.Left
                ' Left and Right step one day from the keyboard base date, clamped into the range.
                AdjustSelectedDate(-1)
                Return True

            Case Windows.Forms.Keys.Right
                AdjustSelectedDate(1)
                Return True

            Case Windows.Forms.Keys.Up
                ' Up steps back one week. Down is one of the toggle keys above.
                AdjustSelectedDate(-7)
                Return True

            Case Windows.Forms.Keys.PageUp
                ' PageUp and PageDown step one month, keeping the day where the target month
                ' allows it.
                AdjustSelectedMonth(-1)
                Return True

            Case Windows.Forms.Keys.PageDown
                AdjustSelectedMonth(1)
                Return True

            Case Windows.Forms.Keys.Home
                ' Home and End jump to the minimum or maximum when one is set.
                MoveSelectedDateToBoundary(preferMinimum:=True)
                Return True

            Case Windows.Forms.Keys.End
                MoveSelectedDateToBoundary(preferMinimum:=False)
                Return True

            Case Windows.Forms.Keys.Escape
                ' Escape is consumed only while the popup is open; otherwise the key returns
                ' False.
                If _isCalendarOpen Then
                    CloseCalendarSafe()
                    Return True
                End If

            Case Windows.Forms.Keys.Back, Windows.Forms.Keys.Delete
                ' Backspace and Delete clear the selection and are consumed only when a date is
                ' selected.
                If _selectedDate.HasValue Then
                    ClearDate()
                    Return True
                End If
        End Select

        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Private Sub ToggleCalendar(ctx As DRAVOLIOThemeContext)
        ' Toggling needs a context, a resolvable runtime, a host, and a control that is both
        ' enabled and visible.
        If ctx Is Nothing Then Return
        If ResolveFloatRuntime() Is Nothing Then Return
        If Host Is Nothing Then Return
        If Not Enabled OrElse Not Visible Then Return

        ' A stale flag whose handle the runtime no longer reports open does not close. It falls
        ' through and reopens the popup.
        If _isCalendarOpen AndAlso IsCurrentCalendarHandleOpen() Then
            CloseCalendarSafe()
            Return
        End If

        ' _lastPixelBounds is also the caller fallback here, so a control with no layout anchor
        ' that has never rendered cannot open the popup.
        Dim anchorBoundsPx As SKRect = ResolveCalendarAnchorBoundsPx(_lastPixelBounds)
        If anchorBoundsPx.Width <= 1F OrElse anchorBoundsPx.Height <= 1F Then Return

        ' Any popup the service still holds is closed before the flag is set, so only one calendar
        ' exists per picker.
        _popupService.CloseAny()
        _isCalendarOpen = True
        _pressed = False
        InvalidateVisual()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' The size is computed first, because the gap and the position policy both depend on it.
        Dim popupSize As SKSize = CalculateCalendarPopupSizePx(ctx, anchorBoundsPx)
        Dim popupBounds As SKRect = DropDownPositionPolicy.Calculate(
            anchorBoundsPx,
            popupSize,
            dpi,
            ResolveCalendarPopupGapPx(ctx, popupSize),
            ResolveSurfaceSizeProvider())

        Dim view As New DRAVOLIODatePickerCalendarView(
            Me,
            _selectedDate,
            ResolveDisplayMonthForOpen(),
            _minimumDate,
            _maximumDate,
            Sub(value As Date)
                SelectedDate = value
                CloseCalendarSafe()
            End Sub,
            Sub(value As Date)
                ' Month navigation inside the calendar is mirrored into _displayMonth as the first
                ' of that month.
                _displayMonth = FirstOfMonth(value)
            End Sub)

        Dim content As New DRAVOLIOFloatControlsContent(
            "DRAVOLIO.DatePicker.Calendar",
            Host,
            Sub()
                ' The content asks the trigger to redraw, for example when its interaction state
                ' should change.
                InvalidateVisual()
            End Sub)

        content.CloseOnEscape = True
        content.CloseOnOutsidePointer = True
        content.AcceptsKeyboardInput = True
        content.AcceptsPointerInput = True
        content.Add(view)

        Try
            ' Bounds are normalized here and again inside ShowCalendarFloat; a second pass over an
            ' already fitted rectangle leaves it in place.
            _popupService.ShowOwned(Me, content, NormalizeCalendarFloatBoundsPx(popupBounds))

            ' ShowOwned can return without a live handle, for example when ShowCalendarFloat
            ' returned Nothing. The open flag and input state are then rolled back.
            If Not IsCurrentCalendarHandleOpen() Then
                _popupService.CloseAny()
                _isCalendarOpen = False
                ResetInputAll()
                InvalidateVisual()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                "DRAVOLIODatePicker.ToggleCalendar.ShowOwned",
                NameOf(ToggleCalendar),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.Popup.vb",
                92)

            ' A throwing show is swallowed and leaves the control in its closed state.
            _isCalendarOpen = False
            ResetInputAll()
            InvalidateVisual()
        End Try
    End Sub

    Private Sub CloseCalendarSafe()
        ' State is captured before it is cleared, so the service is asked to close only when
        ' something was actually open.
        Dim wasOpen As Boolean = _isCalendarOpen
        Dim hadPopup As Boolean = If(_popupService Is Nothing, False, _popupService.CurrentHandle IsNot Nothing OrElse _popupService.CurrentContent IsNot Nothing)

        _isCalendarOpen = False
        ResetInputAll()

        ' Closes only a popup owned by this control. That makes the method harmless to call from
        ' setters, focus loss and the OnClosed callback when nothing is open.
        If wasOpen OrElse hadPopup Then _popupService.CloseIfOwnedBy(Me)
        InvalidateVisual()
    End Sub

    Private Function ShowCalendarFloat(ownerKey As String,
                                       content As IMASFloatContent,
                                       boundsPx As SKRect) As DRAVOLIOFloatHandle
        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse content Is Nothing Then Return Nothing

        boundsPx = NormalizeCalendarFloatBoundsPx(boundsPx)
        ' Degenerate or non-finite bounds return no handle, which ToggleCalendar then treats as a
        ' failed open.
        If boundsPx.Width <= 1F OrElse boundsPx.Height <= 1F Then Return Nothing

        ' A blank owner key falls back to the fixed float key.
        If String.IsNullOrWhiteSpace(ownerKey) Then ownerKey = "DRAVOLIO.DatePicker.Calendar"

        ' CloseSameOwnerThenShow has the runtime replace any float of the same owner. The anchor
        ' is re-resolved with the popup bounds as its last fallback, and the available area comes
        ' from the surface size.
        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.DatePicker.Calendar",
            .OwnerKey = ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = ResolveCalendarAnchorBoundsPx(boundsPx),
            .InitialBoundsPx = boundsPx,
            .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs) If Not IsCurrentCalendarHandleOpen() Then CloseCalendarSafe()
        }

        Return runtime.Show(request)
    End Function

    Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
        If _floatRuntime IsNot Nothing Then Return _floatRuntime
        If _runtimeServices IsNot Nothing Then Return _runtimeServices.TryGetFloatRuntime()
        Return Nothing
    End Function

    Private Function ResolveSurfaceSizeProvider() As Func(Of SKSizeI)
        ' Returns a deferred lookup, so the position policy reads the surface size when it calls
        ' the delegate rather than now.
        Return Function() ResolveSurfaceSizePx()
    End Function

    Private Function ResolveSurfaceSizePx() As SKSizeI
        If SurfaceSizeProvider IsNot Nothing Then
            Try
                Dim size As SKSizeI = SurfaceSizeProvider.Invoke()
                ' A provider result of 1px or less, or an exception, falls through to the runtime
                ' services, and finally to an empty size.
                If size.Width > 1 AndAlso size.Height > 1 Then Return size
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                    "DRAVOLIODatePicker.SurfaceSizeProvider",
                    NameOf(ResolveSurfaceSizePx),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.Popup.vb",
                    159)
            End Try
        End If

        If _runtimeServices IsNot Nothing Then Return _runtimeServices.TryGetSurfaceSizePx()
        Return SKSizeI.Empty
    End Function

    Private Function IsCurrentCalendarHandleOpen() As Boolean
        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        ' Reports False without a runtime or handle, or when the runtime throws, so callers treat
        ' every failure as "closed".
        If runtime Is Nothing OrElse _popupService Is Nothing OrElse _popupService.CurrentHandle Is Nothing Then Return False

        Try
            Return runtime.IsOpen(_popupService.CurrentHandle)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                "DRAVOLIODatePicker.VerifyCalendarHandle",
                NameOf(IsCurrentCalendarHandleOpen),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.Popup.vb",
                174)
            Return False
        End Try
    End Function

    Private Function ResolveDisplayMonthForOpen() As Date
        ' The month shown on open is, in order: the selection's month, then today's month if today
        ' is allowed, then the minimum's month, then the maximum's month. For example, with no
        ' selection and a minimum of 10 August after today, the calendar opens on 1 August.
        If _selectedDate.HasValue Then Return FirstOfMonth(_selectedDate.Value)

        If IsDateAllowed(Date.Today) Then Return FirstOfMonth(Date.Today)
        If _minimumDate.HasValue Then Return FirstOfMonth(_minimumDate.Value)
        If _maximumDate.HasValue Then Return FirstOfMonth(_maximumDate.Value)

        Return FirstOfMonth(_displayMonth)
    End Function

    Private Sub SetSelectedDateInternal(value As Date?, raiseChanged As Boolean)
        ' The value has its time stripped and is clamped before the date-only comparison, so an
        ' equal result causes no redraw and no event.
        Dim normalized As Date? = NormalizeNullableDate(value)
        If normalized.HasValue Then
            normalized = ClampToRange(normalized.Value)
        End If

        If NullableDatesEqual(_selectedDate, normalized) Then Return

        _selectedDate = normalized
        ' Clearing the selection keeps the last display month.
        If _selectedDate.HasValue Then
            _displayMonth = FirstOfMonth(_selectedDate.Value)
        End If

        ' The display text width feeds intrinsic measurement, so layout is invalidated, not just
        ' the visual.
        InvalidateLayoutSlotInternal()
        InvalidateVisual()

        ' The event fires last, after fields and invalidation are consistent, so handlers see the
        ' new state.
        If raiseChanged Then RaiseSelectedDateChangedSafe()
    End Sub

    Private Sub AdjustSelectedDate(deltaDays As Integer)
        Dim baseDate As Date = ResolveKeyboardDateForTrigger()
        ' For example, with a maximum of 31 January and 30 January selected, Right gives 31
        ' January. A second Right clamps back to 31 January, which is unchanged and raises no
        ' event.
        SetSelectedDateInternal(ClampToRange(baseDate.AddDays(deltaDays)), raiseChanged:=True)
    End Sub

    Private Sub AdjustSelectedMonth(deltaMonths As Integer)
        Dim baseDate As Date = ResolveKeyboardDateForTrigger()
        ' AddMonths keeps the day where the target month allows it, so 31 January plus one month
        ' gives the last day of February, which is then range-clamped.
        SetSelectedDateInternal(ClampToRange(baseDate.AddMonths(deltaMonths)), raiseChanged:=True)
    End Sub

    Private Sub MoveSelectedDateToBoundary(preferMinimum As Boolean)
        Dim baseDate As Date
        ' If the requested bound is unset, the selection is kept, or today is used when there is
        ' none. For example, with no maximum and 5 May selected, End changes nothing.
        If preferMinimum AndAlso _minimumDate.HasValue Then
            baseDate = _minimumDate.Value
        ElseIf Not preferMinimum AndAlso _maximumDate.HasValue Then
            baseDate = _maximumDate.Value
        ElseIf _selectedDate.HasValue Then
            baseDate = _selectedDate.Value
        Else
            baseDate = Date.Today
        End If

        SetSelectedDateInternal(ClampToRange(baseDate), raiseChanged:=True)
    End Sub

    Private Function ResolveKeyboardDateForTrigger() As Date
        ' The keyboard base date is the selection, else today if allowed, else the minimum, else
        ' the maximum, else today unclamped; the callers clamp it afterwards.
        If _selectedDate.HasValue Then Return _selectedDate.Value.Date

        Dim today As Date = Date.Today
        If IsDateAllowed(today) Then Return today
        If _minimumDate.HasValue Then Return _minimumDate.Value
        If _maximumDate.HasValue Then Return _maximumDate.Value
        Return today
    End Function

    Private Sub CloseCalendarIfOpenForPolicyChange()
        ' Leaves a closed control untouched, avoiding a needless redraw.
        If Not _isCalendarOpen Then Return
        CloseCalendarSafe()
    End Sub

    Private Function ResolveInteractionState() As DRAVOLIOInteractionState
        ' Precedence runs disabled, pressed, popup open, keyboard focus, hover, then plain
        ' enabled. An open popup therefore keeps the trigger looking focused without keyboard
        ' focus.
        If Not Enabled Then Return DRAVOLIOInteractionState.Disabled
        If _pressed Then Return DRAVOLIOInteractionState.Pressed
        If _isCalendarOpen Then Return DRAVOLIOInteractionState.Focused
        If HasKeyboardFocus Then Return DRAVOLIOInteractionState.Focused
        If _hover Then Return DRAVOLIOInteractionState.Hovered
        Return DRAVOLIOInteractionState.Enabled
    End Function

    Private Sub ResetInputAll()
        _hover = False
        _pressed = False
    End Sub

    Private Function CalculateCalendarPopupSizePx(ctx As DRAVOLIOThemeContext,
                                                  anchorBoundsPx As SKRect) As SKSize
        Dim dpi As Single = PixelSnap.SafeDpi(If(ctx IsNot Nothing, ctx.Dpi, 1F))
        ' A preferred box at least 292 wide, or the anchor width if wider, by 326, scaled by dpi,
        ' only feeds the layout plan. The returned size is recomputed through the plan's profile.
        Dim preferredWidthPx As Single = Math.Max(anchorBoundsPx.Width, 292F * dpi)
        Dim preferredHeightPx As Single = 326F * dpi
        Dim availableBounds As New SKRect(0F, 0F, preferredWidthPx, preferredHeightPx)
        Dim layoutPlan As DRAVOLIODatePickerCalendarLayoutPlan =
            DRAVOLIODatePickerCalendarLayoutPlan.Create(ctx, availableBounds, SizeIntent)
        Dim profile As DRAVOLIOResponsiveLayoutProfile = layoutPlan.ResponsiveProfile

        ' The width is the largest of 248 and 292 converted by the profile and the anchor width in
        ' pixels, so the popup is never narrower than its trigger.
        Dim minimumWidthPx As Single = Math.Max(profile.ContentDipToPx(248F),
                                                Math.Max(anchorBoundsPx.Width,
                                                         profile.ContentDipToPx(292F)))
        Dim heightPx As Single = profile.ContentDipToPx(326F)
        ' A collapsed plan caps the height at the profile's conversion of 267.32.
        If layoutPlan.IsCollapsed Then
            heightPx = Math.Min(heightPx, profile.ContentDipToPx(267.32F))
        End If

        ' Both dimensions are floored at 1px, so the popup size is never zero.
        Return New SKSize(Math.Max(1F, minimumWidthPx), Math.Max(1F, heightPx))
    End Function

    Private Function ResolveCalendarPopupGapPx(ctx As DRAVOLIOThemeContext,
                                               popupSizePx As SKSize) As Single
        ' The responsive profile is resolved against the popup's own size with the calendar plan's
        ' thresholds, and then gives a 6-unit gap with a 1px floor.
        Dim anchorBounds As New SKRect(0F, 0F,
                                       Math.Max(1F, popupSizePx.Width),
                                       Math.Max(1F, popupSizePx.Height))
        Dim profile As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx,
                                                  anchorBounds,
                                                  SizeIntent,
                                                  DRAVOLIODatePickerCalendarLayoutPlan.Thresholds)

        Return Math.Max(1F, profile.GapDipToPx(6F))
    End Function

    Private Function ResolveCalendarAnchorBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim dpi As Single = 1F
        ' Without a host, or when reading its dpi throws, a dpi of 1 is used.
        If Host IsNot Nothing Then
            Try
                dpi = PixelSnap.SafeDpi(Host.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                    "DRAVOLIODatePicker.ResolveAnchorDpi",
                    NameOf(ResolveCalendarAnchorBoundsPx),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.Geometry.vb",
                    61)
                dpi = 1F
            End Try
        End If

        Dim layoutBounds As SKRect = GetLayoutFloatAnchorBoundsPxInternal(dpi)
        ' Bounds from the layout system win. Next comes the last rendered rectangle, and then the
        ' caller's fallback.
        If layoutBounds.Width > 1F AndAlso layoutBounds.Height > 1F Then Return layoutBounds

        If _lastPixelBounds.Width > 1F AndAlso _lastPixelBounds.Height > 1F Then Return _lastPixelBounds
        Return fallbackBoundsPx
    End Function

    Private Function NormalizeCalendarFloatBoundsPx(boundsPx As SKRect) As SKRect
        ' Inverted edges are swapped. A result that is empty, non-finite or 1px or less in either
        ' dimension becomes empty, which callers treat as "do not show".
        If boundsPx.IsEmpty Then Return SKRect.Empty

        Dim left As Single = Math.Min(boundsPx.Left, boundsPx.Right)
        Dim top As Single = Math.Min(boundsPx.Top, boundsPx.Bottom)
        Dim right As Single = Math.Max(boundsPx.Left, boundsPx.Right)
        Dim bottom As Single = Math.Max(boundsPx.Top, boundsPx.Bottom)

        If Single.IsNaN(left) OrElse Single.IsInfinity(left) Then Return SKRect.Empty
        If Single.IsNaN(top) OrElse Single.IsInfinity(top) Then Return SKRect.Empty
        If Single.IsNaN(right) OrElse Single.IsInfinity(right) Then Return SKRect.Empty
        If Single.IsNaN(bottom) OrElse Single.IsInfinity(bottom) Then Return SKRect.Empty

        Dim normalized As New SKRect(left, top, right, bottom)
        If normalized.Width <= 1F OrElse normalized.Height <= 1F Then Return SKRect.Empty

        Dim availableBounds As SKRect = ResolveAvailableBoundsPx(normalized)
        ' When no usable available area exists, the rectangle is only snapped and not fitted.
        If availableBounds.Width <= 1F OrElse availableBounds.Height <= 1F Then
            Return PixelSnap.SnapRectHalf(normalized)
        End If

        ' The popup shrinks to the available size, then shifts to stay inside it. For example,
        ' with available 0,0–800,600, a 292×326 popup at 700,500 moves to 508,274–800,600.
        Dim width As Single = Math.Min(normalized.Width, availableBounds.Width)
        Dim height As Single = Math.Min(normalized.Height, availableBounds.Height)
        Dim x As Single = normalized.Left
        Dim y As Single = normalized.Top

        If x < availableBounds.Left Then x = availableBounds.Left
        If y < availableBounds.Top Then y = availableBounds.Top
        If x + width > availableBounds.Right Then x = availableBounds.Right - width
        If y + height > availableBounds.Bottom Then y = availableBounds.Bottom - height

        Return PixelSnap.SnapRectHalf(New SKRect(x, y, x + width, y + height))
    End Function

    Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        ' Without a usable surface size, the available area is synthesized from the origin to 4px
        ' past the fallback's right and bottom. For example, 100,50–392,376 gives 0,0–396,380.
        Dim surfaceSize As SKSizeI = ResolveSurfaceSizePx()
        If surfaceSize.Width > 1 AndAlso surfaceSize.Height > 1 Then
            Return New SKRect(0F, 0F, CSng(surfaceSize.Width), CSng(surfaceSize.Height))
        End If

        Return New SKRect(0F, 0F,
                          Math.Max(fallbackBoundsPx.Right + 4F, fallbackBoundsPx.Width),
                          Math.Max(fallbackBoundsPx.Bottom + 4F, fallbackBoundsPx.Height))
    End Function

    ''' <summary>
    ''' Both bounds are inclusive, and the value's time is ignored.
    ''' </summary>
    Private Function IsDateAllowed(value As Date) As Boolean
        Dim normalized As Date = value.Date
        If _minimumDate.HasValue AndAlso normalized < _minimumDate.Value Then Return False
        If _maximumDate.HasValue AndAlso normalized > _maximumDate.Value Then Return False
        Return True
    End Function

    Private Function ClampToRange(value As Date) As Date
        Dim normalized As Date = value.Date
        ' The minimum is checked before the maximum. Every range assignment keeps the minimum at
        ' or below the maximum, so the result always lies inside the range.
        If _minimumDate.HasValue AndAlso normalized < _minimumDate.Value Then normalized = _minimumDate.Value
        If _maximumDate.HasValue AndAlso normalized > _maximumDate.Value Then normalized = _maximumDate.Value
        Return normalized
    End Function

    Friend Shared Function TryParseDateText(text As String,
                                            culture As CultureInfo,
                                            ByRef value As Date) As Boolean
        ' The output is reset first, so a failed parse leaves it at Date.MinValue.
        value = Date.MinValue

        Dim normalized As String = If(text, String.Empty).Trim()
        If normalized.Length = 0 Then Return False

        ' A null culture means the current culture. Surrounding whitespace is allowed, and any
        ' parsed time part is discarded.
        Dim safeCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
        Dim parsed As Date
        If Not Date.TryParse(normalized, safeCulture, DateTimeStyles.AllowWhiteSpaces, parsed) Then Return False

        value = parsed.Date
        Return True
    End Function

    ''' <summary>
    ''' Removes the time part while preserving Nothing, so every stored date compares as a calendar
    ''' day.
    ''' </summary>
    Private Shared Function NormalizeNullableDate(value As Date?) As Date?
        If Not value.HasValue Then Return Nothing
        Return value.Value.Date
    End Function

    Friend Shared Function FirstOfMonth(value As Date) As Date
        Return New Date(value.Year, value.Month, 1)
    End Function

    ''' <summary>
    ''' Two Nothing values are equal and a single Nothing is unequal; otherwise only the calendar
    ''' days are compared.
    ''' </summary>
    Private Shared Function NullableDatesEqual(a As Date?, b As Date?) As Boolean
        If a.HasValue <> b.HasValue Then Return False
        If Not a.HasValue Then Return True
        Return a.Value.Date = b.Value.Date
    End Function

    Private Sub RaiseSelectedDateChangedSafe()
        ' A throwing handler stops the remaining handlers in the invocation list, but the
        ' exception is swallowed as diagnostic-only, so it cannot break the input path that raised
        ' the event.
        Try
            RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIODatePicker.SelectedDateChanged",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "RaiseSelectedDateChangedSafe",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Inputs\DatePicker\DRAVOLIODatePicker.Events.vb",
                29)
        End Try
    End Sub

End Class

End Namespace
