' A glyph-only button that tracks hover, press, keyboard focus and an enable flag of its own,
' folds them into one visual state and hands all drawing to a separate renderer. Pointer input
' runs through HitTest, OnMouseDown and OnMouseUp, and Click fires only when a primary-button
' press that began on the control is released over it. Enter or Space activates the button
' directly. Each activation starts a short press-release motion timeline, and its active flag
' keeps the pressed look and a 0.92 glyph scale until the completion callback stops it. Sizes come
' from fixed metrics, with the Toolbar intent choosing the desired size, and a companion policy
' class holds the stateless rules.
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming

Namespace Controls
''' <summary>
''' Themed glyph-only button control with DRAVOLIO-owned interaction chrome.
''' MUST keep icon and background concerns separated: icons render visibly, while hover,
''' press, focus, and disabled states own the button's background chrome.
''' </summary>
Friend NotInheritable Class GlyphButton
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(GlyphButton))

    ' ──────────────────────────────────────────────────────────────────────────
    '  State
    ' ──────────────────────────────────────────────────────────────────────────

    Private ReadOnly _renderer As New GlyphButtonRenderer()
    ''' <summary>
    ''' These defaults are the same values the policy returns for undefined enum input, so a fresh
    ''' button and one given a bad value look alike.
    ''' </summary>
    Private _intent As GlyphButtonIntent = GlyphButtonIntent.Neutral
    Private _iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None
    Private _iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline

    Private _isHovered As Boolean
    Private _isPressed As Boolean
    Private _isKeyboardFocused As Boolean
    ''' <summary>
    ''' Every input path checks this flag, not the base Enabled, so it alone decides hit testing,
    ''' focus eligibility and activation.
    ''' </summary>
    Private _isEnabledEx As Boolean = True

    ''' <summary>
    ''' The runner exists only while a pulse plays. The motion flag keeps the pressed visual after a
    ''' mouse release has already cleared _isPressed.
    ''' </summary>
    Private _pressPulseRunner As DRAVOLIOMotionTimelineRunner
    Private _motionPressActive As Boolean
    ''' <summary>
    ''' Kept for HitTest, which falls back to these bounds when the base reports no usable hit
    ''' bounds.
    ''' </summary>
    Private _lastRenderBoundsPx As SKRect = SKRect.Empty

    ' ──────────────────────────────────────────────────────────────────────────
    '  Events
    ' ──────────────────────────────────────────────────────────────────────────

    Friend Event Click As EventHandler

    ' ──────────────────────────────────────────────────────────────────────────
    '  Intent / Kind / Style
    ' ──────────────────────────────────────────────────────────────────────────

    Friend Property Intent As GlyphButtonIntent
        Get
            Return _intent
        End Get
        Set(value As GlyphButtonIntent)
            ' An undefined value, such as a cast integer, becomes Neutral before the comparison,
            ' so setting an invalid value while already Neutral causes no redraw.
            Dim normalized = GlyphButtonInteractionPolicy.NormalizeIntent(value)
            If _intent = normalized Then Return
            _intent = normalized
            InvalidateVisual()
        End Set
    End Property

    Friend Property IconKind As DRAVOLIOIconKind
        Get
            Return _iconKind
        End Get
        Set(value As DRAVOLIOIconKind)
            Dim normalized = GlyphButtonInteractionPolicy.NormalizeIconKind(value)
            If _iconKind = normalized Then Return
            _iconKind = normalized
            InvalidateVisual()
        End Set
    End Property

    Friend Property IconStyle As DRAVOLIOIconStyle
        Get
            Return _iconStyle
        End Get
        Set(value As DRAVOLIOIconStyle)
            Dim normalized = GlyphButtonInteractionPolicy.NormalizeIconStyle(value)
            If _iconStyle = normalized Then Return
            _iconStyle = normalized
            InvalidateVisual()
        End Set
    End Property

    ' ──────────────────────────────────────────────────────────────────────────
    '  Enabled Override
    ' ──────────────────────────────────────────────────────────────────────────

    Friend Property EnabledEx As Boolean
        Get
            Return _isEnabledEx
        End Get
        Set(value As Boolean)
            If _isEnabledEx = value Then Return
            _isEnabledEx = value

            ' Disabling drops hover and press and ends any pulse, so no stale pressed look
            ' survives. The focus flag stays as it is, but ResolveVisualState reports Disabled
            ' first anyway.
            If Not _isEnabledEx Then
                ClearInteractionState()
                StopPressMotion(clearPressed:=True)
            End If

            InvalidateVisual()
        End Set
    End Property

    Friend ReadOnly Property IsHoveredEx As Boolean
        Get
            Return _isHovered
        End Get
    End Property

    Friend ReadOnly Property IsPressedEx As Boolean
        Get
            Return _isPressed
        End Get
    End Property

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return GlyphButtonInteractionPolicy.CanReceiveKeyboardFocus(_isEnabledEx)
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        MyBase.OnGotKeyboardFocus()

        ' This guard skips a redraw when focus is reported again while the control is already
        ' focused.
        If _isKeyboardFocused Then Return
        _isKeyboardFocused = True
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        MyBase.OnLostKeyboardFocus()

        ' Losing focus also cancels a press, so a later mouse release finds wasPressed false and
        ' raises no Click.
        If Not _isKeyboardFocused AndAlso Not _isPressed Then Return
        _isKeyboardFocused = False
        _isPressed = False
        InvalidateVisual()
    End Sub

    ' ──────────────────────────────────────────────────────────────────────────
    '  Layout Participation
    ' ──────────────────────────────────────────────────────────────────────────

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        ' The preferred and minimum sizes both come from the same measurement, taken with the
        ' control's current SizeIntent.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    ''' <summary>
    ''' The interface members forward to the Friend methods, so layout callers and direct callers
    ''' share one path.
    ''' </summary>
    Private Function GetPreferredLayoutSizeFromSurface(
            context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return GetPreferredLayoutSize(context)
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Private Function GetMinLayoutSizeFromSurface(
            context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return GetMinLayoutSize(context)
    End Function

    Friend Function MeasureIntrinsicSize(
            context As DRAVOLIOSizeContext,
            requestedIntent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

        Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' The argument is true only for the Toolbar intent, which selects the toolbar desired
        ' size. Every other intent gets the standard one.
        Dim desiredSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveGlyphButtonDesiredSize(
            _intent = GlyphButtonIntent.Toolbar)
        Dim minimumSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveGlyphButtonMinimumSize()
        Dim contentInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateGlyphButtonContentInset()
        Dim visualOverflowInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateGlyphButtonVisualOverflowInset()
        ' The touch hit overflow depends on the desired size and on the density of the context
        ' returned by EnsureContext.
        Dim touchHitOverflowInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(
            desiredSize, resolvedContext.Density)

        ' The maximum size is unbounded on both axes. The flag arguments are passed by position,
        ' in the order the resolver declares them.
        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            minimumSize,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            requestedIntent,
            resolvedContext,
            False,
            False,
            contentInset,
            visualOverflowInset,
            touchHitOverflowInset,
            False)
    End Function

    Private Shared Function CreateSizeContext(
            context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

        ' Without a layout context, the size context comes from EnsureContext(Nothing), not from a
        ' conversion.
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ' ──────────────────────────────────────────────────────────────────────────
    '  Render
    ' ──────────────────────────────────────────────────────────────────────────

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        ' Bounds of 1px or less on either axis skip drawing and leave _lastRenderBoundsPx
        ' unchanged, so hit testing keeps the last real size.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        _lastRenderBoundsPx = pixelBounds

        Dim visual = ResolveVisualState()
        ' The scale is binary: 0.92 for the whole pulse, then 1.0. Frame progress values never
        ' affect it.
        Dim pressScale = If(_motionPressActive, 0.92F, 1.0F)

        _renderer.Draw(canvas, ctx, pixelBounds, visual, pressScale, _
                       _intent, _iconKind, _iconStyle, 2.0F)
    End Sub

    ' ──────────────────────────────────────────────────────────────────────────
    '  HitTest
    ' ──────────────────────────────────────────────────────────────────────────

    Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If Not _isEnabledEx Then Return False

        ' The base hit bounds are preferred. If they are 1px or less on either axis, the last
        ' rendered bounds are used instead. Before any real render, both are degenerate and
        ' nothing hits.
        Dim bounds = GetPixelHitBounds(ctx)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then bounds = _lastRenderBoundsPx

        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False
        Return bounds.Contains(ptPx.X, ptPx.Y)
    End Function

    ' ──────────────────────────────────────────────────────────────────────────
    '  Mouse
    ' ──────────────────────────────────────────────────────────────────────────

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        MyBase.OnMouseMove(ctx, ptPx)
        If Not _isEnabledEx Then Return

        ' Hover is recomputed on each move, but a redraw happens only when it flips, not on every
        ' pixel of motion.
        Dim newHover = HitTest(ctx, ptPx)
        If newHover = _isHovered Then Return

        _isHovered = newHover
        ' Moving off the control cancels a press. If the pointer comes back and is released, hover
        ' returns but wasPressed is false, so no Click fires.
        If Not _isHovered Then _isPressed = False

        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If Not _isEnabledEx Then Return False
        ' IsPrimaryButton accepts 0 as well as the integer value of MouseButtons.Left.
        If Not IsPrimaryButton(button) Then Return False
        If Not HitTest(ctx, ptPx) Then Return False

        ' The press is recorded after RequestFocus, so any focus callback that call triggers runs
        ' before _isPressed becomes true.
        RequestFocus()
        _isPressed = True
        _isHovered = True
        InvalidateVisual()

        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' A release of another button is ignored and leaves any primary press in place.
        If Not IsPrimaryButton(button) Then Return False

        Dim wasPressed = _isPressed
        ' This is evaluated before the state is cleared, so it reflects the release point itself.
        Dim isStillOver = _isEnabledEx AndAlso HitTest(ctx, ptPx)

        _isPressed = False
        _isHovered = isStillOver
        InvalidateVisual()

        ' A release that ends a press returns true even without a click, for example when the
        ' pointer is outside at release. A release with no prior press returns false.
        If Not _isEnabledEx Then Return wasPressed
        If Not wasPressed Then Return wasPressed
        If Not isStillOver Then Return wasPressed

        ' The pulse starts before Click is raised, so a handler that disables the button still
        ' ends the pulse through EnabledEx.
        PulsePressReleaseMotion()
        Activate()
        Return True
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        MyBase.OnMouseLeave(ctx)
        ' Leave and cancel redraw only when something was set. Neither stops a running pulse, so a
        ' release pulse finishes on its own.
        If Not _isHovered AndAlso Not _isPressed Then Return
        ClearInteractionState()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        MyBase.OnMouseCancel(ctx)
        If Not _isHovered AndAlso Not _isPressed Then Return
        ClearInteractionState()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        MyBase.OnHostLostFocus(ctx)

        ' Losing host focus also ends a running pulse, which is why it is included in the
        ' early-return check.
        If Not _isHovered AndAlso Not _isPressed AndAlso Not _motionPressActive Then Return

        ClearInteractionState()
        StopPressMotion(clearPressed:=True)
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not GlyphButtonInteractionPolicy.CanActivate(_isEnabledEx) Then Return False

        ' Enter or Space activates at once with no pressed phase: hover and press are cleared, the
        ' pulse plays and Click is raised.
        If GlyphButtonInteractionPolicy.IsKeyboardActivationKey(keyCode) Then
            _isPressed = False
            _isHovered = False
            PulsePressReleaseMotion()
            Activate()
            Return True
        End If

        If GlyphButtonInteractionPolicy.IsKeyboardCancelKey(keyCode) Then
            ' Escape is consumed only when there is hover or press to clear. Otherwise it returns
            ' false.
            If Not _isPressed AndAlso Not _isHovered Then Return False
            _isPressed = False
            _isHovered = False
            StopPressMotion(clearPressed:=True)
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ' ──────────────────────────────────────────────────────────────────────────
    '  Helpers
    ' ──────────────────────────────────────────────────────────────────────────

    Private Function ResolveVisualState() As GlyphButtonVisualState
        ' The motion flag is ORed into pressed, so the pressed chrome lasts for the whole pulse
        ' after _isPressed has been cleared.
        Return GlyphButtonInteractionPolicy.ResolveVisualState(_isEnabledEx,
                                                              _isPressed OrElse _motionPressActive,
                                                              _isHovered,
                                                              _isKeyboardFocused)
    End Function

    Private Sub Activate()
        If Not GlyphButtonInteractionPolicy.CanActivate(_isEnabledEx) Then Return
        RaiseEvent Click(Me, EventArgs.Empty)
    End Sub

    Private Sub ClearInteractionState()
        _isHovered = False
        _isPressed = False
    End Sub

    Private Sub PulsePressReleaseMotion()
        If Not GlyphButtonInteractionPolicy.CanActivate(_isEnabledEx) Then Return

        ' A new activation disposes the old runner without clearing the flag, since the flag is
        ' set again at once. Rapid activations restart the pulse instead of stacking runners.
        StopPressMotion(clearPressed:=False)

        _motionPressActive = True
        ' The plan runs from 0 to 1, but the frame values are never read. ApplyPressMotionFrame
        ' only invalidates, and the completion callback ends the pressed look.
        Dim pressPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.PressRelease, 0.0F, 1.0F)

        ' The callbacks are invalidate, per-frame and completion, and the last argument is
        ' Nothing.
        _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me, "GlyphButton.PressReleasePulse", pressPlan, AddressOf InvalidateVisual,
            AddressOf ApplyPressMotionFrame, AddressOf CompletePressMotionFrame, Nothing)

        _pressPulseRunner.Start()
        InvalidateVisual()
    End Sub

    Private Sub ApplyPressMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        InvalidateVisual()
    End Sub

    Private Sub CompletePressMotionFrame(frame As DRAVOLIOMotionFrame)
        ' On completion the current runner is disposed and the flag cleared, so the next render
        ' uses scale 1.0 and the non-pulse state.
        StopPressMotion(clearPressed:=True)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Calling this twice is harmless because the runner is nulled. clearPressed is false only when
    ''' PulsePressReleaseMotion restarts the pulse right away.
    ''' </summary>
    Private Sub StopPressMotion(clearPressed As Boolean)
        If _pressPulseRunner IsNot Nothing Then
            _pressPulseRunner.Dispose()
            _pressPulseRunner = Nothing
        End If

        If clearPressed Then
            _motionPressActive = False
        End If
    End Sub

    Private Shared Function IsPrimaryButton(button As Integer) As Boolean
        ' Zero is treated as the primary button alongside MouseButtons.Left.
        Return button = 0 OrElse button = CInt(MouseButtons.Left)
    End Function

    ' ──────────────────────────────────────────────────────────────────────────
    '  Dispose
    ' ──────────────────────────────────────────────────────────────────────────

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The pulse is stopped before the renderer is disposed. A failure while disposing the
        ' renderer goes to the silencer, so MyBase.Dispose still runs.
        If disposing Then
            StopPressMotion(clearPressed:=True)
            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' ──────────────────────────────────────────────────────────────────────────
    '  Caller-side size setters (Friend)
    ' ──────────────────────────────────────────────────────────────────────────

    Friend Function WithSize(requestedSize As DRAVOLIOSize) As GlyphButton
        ' These setters only forward to SetSize and return the same instance, so calls can be
        ' chained onto construction.
        SetSize(requestedSize)
        Return Me
    End Function

    Friend Function WithDefaultSize() As GlyphButton
        SetSize(DRAVOLIOSize.Default)
        Return Me
    End Function

    Friend Function WithCompactSize() As GlyphButton
        SetSize(DRAVOLIOSize.Compact)
        Return Me
    End Function

    Friend Function WithLargeSize() As GlyphButton
        SetSize(DRAVOLIOSize.Large)
        Return Me
    End Function

    Friend Function WithFillWidthSize() As GlyphButton
        SetSize(DRAVOLIOSize.FillWidth)
        Return Me
    End Function

    Friend Function WithHugContentSize() As GlyphButton
        SetSize(DRAVOLIOSize.HugContent)
        Return Me
    End Function

End Class

''' <summary>
''' Normalizes and resolves GlyphButton interaction state without owning input events.
''' </summary>
Friend NotInheritable Class GlyphButtonInteractionPolicy

    ''' <summary>
    ''' The private constructor blocks instances, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeIntent(value As GlyphButtonIntent) As GlyphButtonIntent
        ' Enum.IsDefined rejects any value not declared by the enum, such as an out-of-range cast
        ' integer, and the fallback is returned instead.
        If [Enum].IsDefined(GetType(GlyphButtonIntent), value) Then Return value
        Return GlyphButtonIntent.Neutral
    End Function

    Friend Shared Function NormalizeIconKind(value As DRAVOLIOIconKind) As DRAVOLIOIconKind
        If [Enum].IsDefined(GetType(DRAVOLIOIconKind), value) Then Return value
        Return DRAVOLIOIconKind.None
    End Function

    Friend Shared Function NormalizeIconStyle(value As DRAVOLIOIconStyle) As DRAVOLIOIconStyle
        If [Enum].IsDefined(GetType(DRAVOLIOIconStyle), value) Then Return value
        Return DRAVOLIOIconStyle.Outline
    End Function

    Friend Shared Function CanReceiveKeyboardFocus(isEnabled As Boolean) As Boolean
        Return isEnabled
    End Function

    Friend Shared Function CanActivate(isEnabled As Boolean) As Boolean
        Return isEnabled
    End Function

    Friend Shared Function IsKeyboardActivationKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Enter OrElse keyCode = Keys.Space
    End Function

    Friend Shared Function IsKeyboardCancelKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Escape
    End Function

    ''' <summary>
    ''' Precedence runs Disabled, then Pressed, then Hover, then Focused, then Normal. For example,
    ''' an enabled button that is both hovered and focused resolves to Hover, so focus chrome shows
    ''' only once the pointer is away.
    ''' </summary>
    Friend Shared Function ResolveVisualState(isEnabled As Boolean,
                                              isPressed As Boolean,
                                              isHovered As Boolean,
                                              isKeyboardFocused As Boolean) As GlyphButtonVisualState
        If Not isEnabled Then Return GlyphButtonVisualState.Disabled
        If isPressed Then Return GlyphButtonVisualState.Pressed
        If isHovered Then Return GlyphButtonVisualState.Hover
        If isKeyboardFocused Then Return GlyphButtonVisualState.Focused
        Return GlyphButtonVisualState.Normal
    End Function

End Class
End Namespace
