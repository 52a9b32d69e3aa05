' Implements a toggle switch control with an optional label. It is drawn by ToggleSwitchPainter
' and sized through the shared intrinsic size metrics, and a static policy class decides text
' cleanup, key mapping and when input is allowed. Mouse presses, key presses and the public Toggle
' and SetChecked methods all end in SetCheckedInternal, which updates _checked, raises
' CheckedChanged and either animates _selectionProgress through a motion timeline runner or snaps
' it to 0 or 1. Render stores the pixel bounds it drew into, and PreciseHitTest reuses them so
' that hover and clicks match the drawn switch. Hover, pressed and focus flags are transient and
' are cleared on mouse leave, cancel, focus loss, disable and detach, and detach and dispose also
' stop any running animation.
Imports System.Text
Imports SkiaSharp

Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
    Public NotInheritable Class DRAVOLIOToggleSwitch
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type, the first time the class is used, and passed to the painter on
        ''' every draw; if ResolveContractOrThrow throws, type initialization fails.
        ''' </summary>
        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToggleSwitch))

        ''' <summary>
        ''' Owned by this control and released in Dispose.
        ''' </summary>
        Private ReadOnly _painter As New ToggleSwitchPainter()

        ''' <summary>
        ''' Always holds normalized text and never Nothing, because only the Text setter writes it.
        ''' </summary>
        Private _text As String = String.Empty
        Private _checked As Boolean
        ''' <summary>
        ''' Hover, pressed and focus are transient visual flags that ResetTransientState clears
        ''' together.
        ''' </summary>
        Private _isHover As Boolean
        Private _isPressed As Boolean
        Private _hasFocus As Boolean

        ''' <summary>
        ''' Non-null only while a selection animation is running; StopSelectionMotion and
        ''' CompleteSelectionMotionFrame dispose and clear it.
        ''' </summary>
        Private _selectionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Drawn selection position passed to the painter, from 0 (unchecked) to 1 (checked).
        ''' Between animations it equals the checked state, and during one it follows the runner's
        ''' frames.
        ''' </summary>
        Private _selectionProgress As Single = 0.0F
        ''' <summary>
        ''' Pixel rect from the last Render, which PreciseHitTest reuses; it is empty until the
        ''' first render and again after detach, when hit testing falls back to GetPixelBounds.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty

        Public Event CheckedChanged As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String)
            Me.New()
            Me.Text = text
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                ' The comparison uses the normalized value, so setting "On " while the text is
                ' "On" raises no TextChanged and causes no redraw.
                Dim normalized As String = DRAVOLIOToggleSwitchInteractionPolicy.NormalizeText(value)
                If _text = normalized Then
                    Return
                End If

                _text = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(ByVal value As Boolean)
                ' The property setter never animates and ignores Enabled and Visible; SetChecked
                ' and Toggle are the paths that check whether interaction is allowed.
                SetCheckedInternal(value, animate:=False)
            End Set
        End Property

        Public Shared Function Create(Optional ByVal text As String = Nothing,
                                      Optional ByVal isChecked As Boolean = False) As DRAVOLIOToggleSwitch
            Dim toggle As New DRAVOLIOToggleSwitch()
            ' Skipping Nothing leaves the empty default in place, which is what the setter would
            ' store anyway.
            If Not text Is Nothing Then
                toggle.Text = text
            End If

            ' A new instance starts unchecked, so isChecked = False raises no CheckedChanged.
            toggle.Checked = isChecked
            Return toggle
        End Function

        Friend Shared Function [Default]() As DRAVOLIOToggleSwitch
            Return Create(Nothing, False)
        End Function

        Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOToggleSwitch
            Return WithBounds(bounds)
        End Function

        Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOToggleSwitch
            Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Function

        Friend Function WithBounds(ByVal x As Single,
                                   ByVal y As Single,
                                   ByVal width As Single,
                                   ByVal height As Single) As DRAVOLIOToggleSwitch
            ' Non-finite coordinates become 0, and NaN, infinite or negative extents become 0, so
            ' (5, NaN, -10, 20) yields a rect from (5, 0) to (5, 20) instead of an inverted or
            ' non-finite one.
            Dim left As Single = NormalizeCoordinate(x)
            Dim top As Single = NormalizeCoordinate(y)
            Dim normalizedWidth As Single = NormalizeExtent(width)
            Dim normalizedHeight As Single = NormalizeExtent(height)

            SetLocalLayoutBoundsInternal(New SKRect(left,
                                                    top,
                                                    left + normalizedWidth,
                                                    top + normalizedHeight))
            Return Me
        End Function

        Public Function WithText(ByVal text As String) As DRAVOLIOToggleSwitch
            ' NormalizeText is idempotent, so the setter's own normalization leaves this result
            ' unchanged.
            Me.Text = DRAVOLIOToggleSwitchInteractionPolicy.NormalizeText(text)
            Return Me
        End Function

        Public Function WithChecked(Optional ByVal value As Boolean = True) As DRAVOLIOToggleSwitch
            Me.Checked = value
            Return Me
        End Function

        Public Function CheckedState(Optional ByVal value As Boolean = True) As DRAVOLIOToggleSwitch
            ' Alias of WithChecked, with the same default of True.
            Return WithChecked(value)
        End Function

        Public Function [Unchecked]() As DRAVOLIOToggleSwitch
            Me.Checked = False
            Return Me
        End Function

        Public Function ToggleState() As DRAVOLIOToggleSwitch
            [Toggle]()
            Return Me
        End Function

        Public Sub [Toggle]()
            ' Does nothing while the control is disabled or hidden; otherwise it flips the state
            ' with animation, and because the state always differs, CheckedChanged is always
            ' raised.
            If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Enabled, Visible) Then
                Return
            End If

            SetCheckedInternal(DRAVOLIOToggleSwitchInteractionPolicy.ResolveNextChecked(Checked), animate:=True)
        End Sub

        ''' <summary>
        ''' Unlike the Checked property, this refuses changes while the control is disabled or
        ''' hidden, and it switches without animation.
        ''' </summary>
        Public Sub SetChecked(ByVal value As Boolean)
            If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Enabled, Visible) Then
                Return
            End If

            Me.Checked = value
        End Sub

        Friend Function OnCheckedChanged(ByVal handler As EventHandler) As DRAVOLIOToggleSwitch
            ' A null handler is ignored and the instance is still returned.
            If Not handler Is Nothing Then
                AddHandler CheckedChanged, handler
            End If

            Return Me
        End Function

        Friend Function OnCheckedChanged(ByVal action As Action(Of DRAVOLIOToggleSwitch, Boolean)) As DRAVOLIOToggleSwitch
            If action Is Nothing Then
                Return Me
            End If

            ' The wrapper reads Checked when the event fires; SetCheckedInternal raises the event
            ' after updating _checked, so the action sees the new value.
            AddHandler CheckedChanged,
                Sub(sender, e)
                    action(Me, Checked)
                End Sub

            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries run the full intrinsic measurement and take one part of its
            ' result; a null context is replaced by an unbounded default in CreateSizeContext.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureCtx As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Whitespace-only text counts as no label, although it is still passed to the text
            ' measurement below.
            Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(_text)
            ' The fixed values 36, 8 and 4 recur in the desired and minimum size calls below, so
            ' they have to be kept in step by hand.
            Dim textAvailableWidth As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectionLabelAvailableWidth(
                measureCtx.AvailableSize.Width,
                36.0F,
                8.0F,
                4.0F)
            Dim textSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(
                measureCtx.IntegrationContext,
                _text,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                textAvailableWidth,
                False).Size

            Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlDesiredSize(
                36.0F,
                20.0F,
                24.0F,
                8.0F,
                4.0F,
                4.0F,
                textSize,
                hasText,
                measureCtx.AvailableSize.Width)
            Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlMinimumSize(
                36.0F,
                20.0F,
                24.0F,
                8.0F,
                4.0F,
                18.0F,
                4.0F,
                textSize,
                hasText)

            ' The maximum size is unbounded in both directions, and the touch hit overflow is
            ' derived from the desired size and the context's density.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                measureCtx,
                True,
                False,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, measureCtx.Density),
                False)
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Focus is accepted only while the control is both enabled and visible.
            Return Enabled AndAlso Visible
        End Function

        Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext,
                                               ByVal keyCode As Keys) As Boolean
            ' Keys are handled in this order: nothing while interaction is not allowed, then
            ' Escape, then Space or Enter, then the direction keys. Returning False leaves the key
            ' unhandled.
            If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If

            If DRAVOLIOToggleSwitchInteractionPolicy.ShouldCancelFromKey(keyCode) Then
                ' Escape clears hover and pressed but keeps focus, and the key is reported as
                ' handled.
                ResetTransientState(clearFocus:=False)
                Return True
            End If

            If DRAVOLIOToggleSwitchInteractionPolicy.ShouldToggleFromKey(keyCode) Then
                [Toggle]()
                Return True
            End If

            Dim nextChecked As Boolean = Checked
            ' Home or Left forces the switch off and End or Right forces it on. Pressing Right
            ' while already on still returns True, but SetCheckedInternal sees no change and
            ' raises no event.
            If DRAVOLIOToggleSwitchInteractionPolicy.TryResolveKeyboardState(keyCode, Checked, nextChecked) Then
                SetCheckedInternal(nextChecked, animate:=True)
                ResetTransientState(clearFocus:=False)
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnGotKeyboardFocus()
            ' Skips the redraw when focus was already recorded.
            If _hasFocus Then
                Return
            End If

            _hasFocus = True
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            ' Losing keyboard focus also clears the focus flag, whereas a host focus loss below
            ' keeps it.
            ResetTransientState(clearFocus:=True)
        End Sub

        Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
            ResetTransientState(clearFocus:=False)
        End Sub

        Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                       ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal pixelBounds As SKRect)
            ' Nothing is drawn when the canvas or theme context is missing or when the area is at
            ' most 1 pixel wide or tall, and in that case the stored render bounds stay as they
            ' were.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse
               pixelBounds.Width <= 1.0F OrElse
               pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' Stored before drawing so that later hit tests use exactly this rect.
            _lastRenderBoundsPx = pixelBounds
            _painter.Draw(
                canvas,
                ctx,
                pixelBounds,
                _text,
                If(ctx Is Nothing, 1.0F, ctx.Dpi),
                _isHover,
                _isPressed,
                _hasFocus,
                Enabled,
                _checked,
                _contract,
                _selectionProgress)
        End Sub

        Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext,
                                                 ByVal ptPx As SKPoint,
                                                 ByVal button As Integer) As Boolean
            ' Only the left button counts, and presses outside the switch's interactive rect are
            ' not consumed. A valid press requests focus and shows the pressed look but does not
            ' toggle; the change happens on mouse up.
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If
            If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If
            If Not PreciseHitTest(ctx, ptPx) Then
                Return False
            End If

            RequestFocus()
            _isPressed = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext,
                                               ByVal ptPx As SKPoint,
                                               ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' The pressed flag is cleared on every left release. A toggle needs both a press that
            ' began on the switch and a release inside it, so dragging off before releasing
            ' cancels it.
            Dim wasPressed As Boolean = _isPressed
            _isPressed = False

            If wasPressed AndAlso PreciseHitTest(ctx, ptPx) Then
                [Toggle]()
                Return True
            End If

            ' A press released outside only redraws to drop the pressed look, but the event is
            ' still reported as handled.
            If wasPressed Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext,
                                            ByVal ptPx As SKPoint)
            ' PreciseHitTest returns False while the control is disabled or hidden, so hover
            ' clears then; the redraw happens only when hover actually changes.
            Dim hovered As Boolean = PreciseHitTest(ctx, ptPx)
            If _isHover = hovered Then
                Return
            End If

            _isHover = hovered
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
            ResetTransientState(clearFocus:=False)
        End Sub

        Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
            ResetTransientState(clearFocus:=False)
        End Sub

        Protected Overrides Sub OnEnabledChanged()
            ' Disabling or hiding clears hover, pressed and focus. The redraw is unconditional
            ' because the painter also receives Enabled.
            If DRAVOLIOToggleSwitchInteractionPolicy.ShouldResetTransientState(Enabled, Visible) Then
                ResetTransientState(clearFocus:=True)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnDetached()
            ' Snaps the animation to the checked state and forgets the render bounds, so a hit
            ' test after reattachment recomputes bounds instead of using old ones; the base runs
            ' last.
            ResetTransientState(clearFocus:=True)
            StopSelectionMotion(syncToCheckedState:=True)
            _lastRenderBoundsPx = SKRect.Empty
            MyBase.OnDetached()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Motion stops before the painter is released, and any exception from the
                ' painter's Dispose goes to the silencer so that MyBase.Dispose still runs.
                StopSelectionMotion(syncToCheckedState:=True)
                Try
                    _painter.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Private Function PreciseHitTest(ByVal ctx As DRAVOLIOThemeContext,
                                        ByVal ptPx As SKPoint) As Boolean
            If Not DRAVOLIOToggleSwitchInteractionPolicy.CanInteract(Enabled, Visible) Then
                Return False
            End If

            ' Prefers the bounds of the last Render and falls back to GetPixelBounds when nothing
            ' has rendered yet or the stored rect is empty.
            Dim bounds As SKRect = _lastRenderBoundsPx
            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                bounds = GetPixelBounds(ctx)
            End If

            If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
                Return False
            End If

            ' Only the interactive rect from the layout counts, so a point inside the control
            ' bounds but outside that rect is not a hit.
            Dim layout As ToggleSwitchLayoutHelper.LayoutInfo = ToggleSwitchLayoutHelper.BuildLayout(
                ctx,
                bounds,
                _text,
                False,
                _checked,
                -1.0F)
            If layout.InteractiveRect.Width <= 0.0F OrElse
               layout.InteractiveRect.Height <= 0.0F Then
                Return False
            End If

            Return layout.InteractiveRect.Contains(ptPx)
        End Function

        Private Sub ResetTransientState(ByVal clearFocus As Boolean)
            ' Whether to redraw is decided before clearing. With hover set it redraws, but with no
            ' flag set, or with only focus set and clearFocus False, nothing is invalidated.
            Dim shouldInvalidate As Boolean = _isHover OrElse _isPressed OrElse (clearFocus AndAlso _hasFocus)
            _isHover = False
            _isPressed = False
            If clearFocus Then
                _hasFocus = False
            End If

            If shouldInvalidate Then
                InvalidateVisual()
            End If
        End Sub

        Private Sub SetCheckedInternal(ByVal value As Boolean,
                                       ByVal animate As Boolean)
            ' A request for the current state returns before any event or animation change.
            If _checked = value Then
                Return
            End If

            ' Captures the current drawn position, which may be mid-animation, so reversing at
            ' progress 0.4 animates from 0.4 to 0 instead of jumping.
            Dim fromProgress As Single = ResolveSelectionProgressForState(_selectionProgress, _checked)
            _checked = value
            If animate Then
                StartSelectionMotion(
                    fromProgress,
                    If(_checked, 1.0F, 0.0F))
            Else
                StopSelectionMotion(syncToCheckedState:=True)
            End If

            ' Raised after _checked and the motion are updated, so handlers observe the new state
            ' even while the animation is still running.
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        Private Sub StartSelectionMotion(ByVal fromProgress As Single,
                                         ByVal toProgress As Single)
            fromProgress = ClampMotionProgress(fromProgress)
            toProgress = ClampMotionProgress(toProgress)
            ' Any earlier runner is disposed without syncing, because syncing would snap progress
            ' to the new checked end before the animation starts.
            StopSelectionMotion(syncToCheckedState:=False)

            _selectionProgress = fromProgress

            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.SelectionMove,
                fromProgress,
                toProgress)
            ' The runner receives InvalidateVisual, ApplySelectionMotionFrame and
            ' CompleteSelectionMotionFrame as callbacks; the last two update _selectionProgress as
            ' frames arrive and at the end.
            _selectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOToggleSwitch.SelectionMove",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplySelectionMotionFrame,
                AddressOf CompleteSelectionMotionFrame,
                Nothing)
            _selectionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplySelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            ' Each frame value is clamped to the range 0 to 1, and a null frame is skipped.
            _selectionProgress = ClampMotionProgress(frame.Value)
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            ' Completion ignores the frame's value and snaps to the end that matches _checked,
            ' then releases the runner.
            _selectionProgress = If(_checked, 1.0F, 0.0F)
            If Not _selectionRunner Is Nothing Then
                _selectionRunner.Dispose()
                _selectionRunner = Nothing
            End If

            InvalidateVisual()
        End Sub

        Private Sub StopSelectionMotion(ByVal syncToCheckedState As Boolean)
            If Not _selectionRunner Is Nothing Then
                _selectionRunner.Dispose()
                _selectionRunner = Nothing
            End If

            ' With syncToCheckedState False the progress stays where it was, which
            ' StartSelectionMotion depends on.
            If syncToCheckedState Then
                _selectionProgress = If(_checked, 1.0F, 0.0F)
            End If
        End Sub

        Private Shared Function ResolveSelectionProgressForState(ByVal currentProgress As Single,
                                                                 ByVal currentChecked As Boolean) As Single
            ' A non-finite progress falls back to the current state's end, which is 1 when checked
            ' and 0 otherwise, rather than the fixed 0 that ClampMotionProgress would give.
            If Single.IsNaN(currentProgress) OrElse Single.IsInfinity(currentProgress) Then
                Return If(currentChecked, 1.0F, 0.0F)
            End If

            Return ClampMotionProgress(currentProgress)
        End Function

        ''' <summary>
        ''' NaN and infinities give 0, and finite values are clamped to the range 0 to 1, so 1.3
        ''' becomes 1 and -0.2 becomes 0.
        ''' </summary>
        Private Shared Function ClampMotionProgress(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            If value <= 0.0F Then
                Return 0.0F
            End If

            If value >= 1.0F Then
                Return 1.0F
            End If

            Return value
        End Function

        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a layout context, measurement uses an unbounded available size, the default
            ' density and no theme context.
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    CType(Nothing, DRAVOLIOThemeContext))
            End If

            Return context.ToSizeContext()
        End Function

        Private Shared Function NormalizeExtent(ByVal value As Single) As Single
            ' NaN, infinite and negative extents become 0, while the coordinates below may be
            ' negative and become 0 only when they are non-finite.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

        Private Shared Function NormalizeCoordinate(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 0.0F
            End If

            Return value
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOToggleSwitch
            SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOToggleSwitchInteractionPolicy
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeText(ByVal value As String) As String
            ' CRLF, CR, LF and tab become spaces, every whitespace run collapses to one space, and
            ' the ends are trimmed: "  On" CR LF TAB "Off " becomes "On Off".
            Return CollapseSpaces((If(value, String.Empty)).
                Replace(vbCrLf, " ").
                Replace(vbCr, " ").
                Replace(vbLf, " ").
                Replace(vbTab, " ")).Trim()
        End Function

        Friend Shared Function CanInteract(ByVal isEnabled As Boolean,
                                           ByVal isVisible As Boolean) As Boolean
            ' Used both to gate actions and, through PreciseHitTest, to suppress hover while the
            ' control is disabled or hidden.
            Return isEnabled AndAlso isVisible
        End Function

        Friend Shared Function ResolveNextChecked(ByVal current As Boolean) As Boolean
            Return Not current
        End Function

        Friend Shared Function ShouldToggleFromKey(ByVal keyCode As Keys) As Boolean
            ' Space and Enter flip the state; OnKeyDown checks Escape before these keys.
            Return keyCode = Keys.Space OrElse keyCode = Keys.Enter
        End Function

        Friend Shared Function ShouldCancelFromKey(ByVal keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        Friend Shared Function TryResolveKeyboardState(ByVal keyCode As Keys,
                                                       ByVal current As Boolean,
                                                       ByRef nextChecked As Boolean) As Boolean
            ' Home and Left, and End and Right, set a fixed state rather than flipping it. For any
            ' other key nextChecked is set back to current and False is returned.
            Select Case keyCode
                Case Keys.Home, Keys.Left
                    nextChecked = False
                    Return True

                Case Keys.End, Keys.Right
                    nextChecked = True
                    Return True

                Case Else
                    nextChecked = current
                    Return False
            End Select
        End Function

        Friend Shared Function ShouldResetTransientState(ByVal isEnabled As Boolean,
                                                         ByVal isVisible As Boolean) As Boolean
            ' The exact opposite of CanInteract.
            Return Not isEnabled OrElse Not isVisible
        End Function

        Private Shared Function CollapseSpaces(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim builder As New StringBuilder(value.Length)
            Dim previousWasSpace As Boolean = False

            ' Any Char.IsWhiteSpace character, including a non-breaking space, joins a run that is
            ' replaced by one ASCII space.
            For Each ch As Char In value
                If Char.IsWhiteSpace(ch) Then
                    If Not previousWasSpace Then
                        builder.Append(" "c)
                        previousWasSpace = True
                    End If
                Else
                    builder.Append(ch)
                    previousWasSpace = False
                End If
            Next

            Return builder.ToString()
        End Function

    End Class

End Namespace
