' Implements a checkbox control on the library's own control base. It keeps the checked value, the
' label text and transient pointer and keyboard visuals, and hands all painting to a
' CheckBoxPainter. Mouse and key handlers update the hover, pressed and focus flags and call
' Toggle. After a toggle, a short press-release motion keeps the pressed look on screen until its
' timeline completes. Render stores the pixel bounds it drew into, and hit testing rebuilds the
' same layout from those bounds, so the clickable area matches what is shown. Layout participation
' and intrinsic sizing forward to shared size metrics using the measured label text.
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' DRAVOLIO native checkbox.
    ''' Acrylic surface + visual primitives; typography routed through the
    ''' Values/DRAVOLIOTypography shared typographic kernel.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOCheckBox
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ' Contract
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCheckBox))

        ' Painter
        Private ReadOnly _painter As New CheckBoxPainter()

        ''' <summary>
        ''' Raised by the Checked setter only when the stored value actually changes, whether the
        ''' change comes from code, a click or a key.
        ''' </summary>
        Public Event CheckedChanged As EventHandler

        ' State
        Private _text As String = String.Empty
        ''' <summary>
        ''' Read by Render each frame. It changes only through the Checked property, so every change
        ''' raises CheckedChanged.
        ''' </summary>
        Private _checked As Boolean

        Private _isHover As Boolean
        Private _isPressed As Boolean
        ''' <summary>
        ''' Separate from whether the control holds keyboard focus. OnHostLostFocus clears hover and
        ''' press but leaves this flag set.
        ''' </summary>
        Private _hasFocusVisual As Boolean
        ''' <summary>
        ''' At most one runner exists at a time. Any earlier one is disposed before a new pulse
        ''' starts, and it is disposed on completion, on cancel and in Dispose.
        ''' </summary>
        Private _pressPulseRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Keeps the pressed look after the mouse or key is released. Render passes it OR'd with
        ''' _isPressed, so the pulse shows as pressed until the runner completes.
        ''' </summary>
        Private _motionPressActive As Boolean
        ''' <summary>
        ''' The bounds of the last Render call. PreciseHitTest prefers them over a fresh
        ''' GetPixelBounds so hit testing uses the same rectangle that was painted. OnDetached
        ''' resets them.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(text As String)
            Me.New()
            Me.Text = text
        End Sub

        Public Shared Function Create(
            Optional ByVal text As String = Nothing,
            Optional ByVal isChecked As Boolean = False) As DRAVOLIOCheckBox
            Dim checkBox As New DRAVOLIOCheckBox()
            ' Passing Nothing leaves the default empty label. Setting Checked to False on a new
            ' instance matches the current value and raises no event.
            If text IsNot Nothing Then checkBox.Text = text
            checkBox.Checked = isChecked
            Return checkBox
        End Function

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOCheckBoxInteractionPolicy.NormalizeText(value)
                ' Null is stored as an empty string. Assigning the same text again raises no
                ' TextChanged and causes no repaint.
                If _text = normalized Then Return
                _text = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property [Checked] As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                ' NormalizeChecked returns its input unchanged, so any value other than the
                ' current one is stored and announced.
                Dim normalized = DRAVOLIOCheckBoxInteractionPolicy.NormalizeChecked(value)
                If _checked = normalized Then Return
                _checked = normalized
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            Dim safeX = NormalizeCoordinate(x)
            Dim safeY = NormalizeCoordinate(y)
            ' Invalid input is clamped instead of rejected. For example, SetBounds(NaN, 10, -5,
            ' 20) stores the rectangle left 0, top 10, right 0, bottom 30.
            SetLocalLayoutBoundsInternal(New SKRect(safeX, safeY, safeX + NormalizeExtent(width), safeY + NormalizeExtent(height)))
        End Sub

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOCheckBox
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOCheckBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOCheckBox
            Text = value
            Return Me
        End Function

        Public Function WithChecked(Optional value As Boolean = True) As DRAVOLIOCheckBox
            [Checked] = value
            Return Me
        End Function

        Public Sub Toggle()
            ' A disabled or hidden box ignores Toggle, including calls made from code. The change
            ' goes through the Checked setter, so CheckedChanged still fires.
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return
            [Checked] = DRAVOLIOCheckBoxInteractionPolicy.ResolveNextChecked(_checked)
        End Sub

        Public Sub [SetChecked](value As Boolean)
            [Checked] = value
        End Sub

        Public Sub SetFocusVisual(value As Boolean)
            SetKeyboardFocusInternal(value)
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' Both the preferred and the minimum layout size come from one intrinsic measurement.
            ' A Nothing context measures against unbounded space.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' The interface members are private and forward to the Friend methods, so internal callers
        ''' and layout code use the same path.
        ''' </summary>
        Private Function GetPreferredLayoutSizeCore(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function GetMinLayoutSizeCore(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim safeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' True when the label has at least one non-whitespace character. A whitespace-only
            ' label is measured but flagged as absent.
            Dim hasVisibleCheckMark = Not String.IsNullOrWhiteSpace(_text)
            Dim labelAvailableWidth = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectionLabelAvailableWidth(safeContext.AvailableSize.Width, 18.0F, 8.0F, 4.0F)
            ' The label is measured in Body style within the width left over from the available
            ' width. The same text size then feeds both the desired size and the minimum size.
            Dim textSize = DRAVOLIOLayoutTextMeasureGateway.Measure(safeContext.IntegrationContext, _text, DRAVOLIOTextStyle.Body, labelAvailableWidth, False).Size
            Dim desiredSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlDesiredSize(18.0F, 18.0F, 24.0F, 8.0F, 4.0F, 4.0F, textSize, hasVisibleCheckMark, safeContext.AvailableSize.Width)
            Dim minSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlMinimumSize(18.0F, 18.0F, 24.0F, 8.0F, 4.0F, 18.0F, 4.0F, textSize, hasVisibleCheckMark)
            ' The maximum size is unbounded in both directions. The touch hit inset is derived
            ' from the desired size and the context density.
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minSize, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, safeContext, True, False, DRAVOLIOLayoutInset.Empty, DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset, DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desiredSize, safeContext.Density), False)
        End Function

        Private Function MeasureIntrinsicSizeCore(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCheckBoxInteractionPolicy.WantsKeyboardFocus(Enabled, Visible)
        End Function

        Protected Overrides Sub OnGotKeyboardFocus()
            ' Gaining focus again while the focus visual is already shown does not repaint.
            If _hasFocusVisual Then
                Return
            End If
            _hasFocusVisual = True
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            ' Captured before the flags are cleared so the control repaints only if something
            ' visible actually changes.
            Dim hadVisualState = _hasFocusVisual OrElse _isPressed OrElse _motionPressActive
            _hasFocusVisual = False
            _isPressed = False
            StopPressMotion(True)
            If hadVisualState Then
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Passing False keeps the focus visual when the host window loses focus, unlike
            ' disabling or detaching.
            ResetTransientState(False)
        End Sub

        Protected Overrides Function OnKeyDown(
            ctx As DRAVOLIOThemeContext,
            keyCode As Keys) As Boolean

            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return False

            ' Space and Enter toggle immediately on key down and start the press pulse. They need
            ' no key-up pairing.
            If DRAVOLIOCheckBoxInteractionPolicy.ShouldToggleFromKey(keyCode) Then
                Toggle()
                PulsePressReleaseMotion()
                Return True
            End If

            ' Escape is consumed only while a press or pulse is showing. Otherwise it falls
            ' through as unhandled for other handlers.
            If DRAVOLIOCheckBoxInteractionPolicy.ShouldCancelFromKey(keyCode) AndAlso (_isPressed OrElse _motionPressActive) Then
                _isPressed = False
                StopPressMotion(True)
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub Render(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            pixelBounds As SKRect)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' Stored before painting, so a click that arrives before the next frame is tested
            ' against these bounds.
            _lastRenderBoundsPx = pixelBounds
            _painter.Draw(
                canvas,
                ctx,
                pixelBounds,
                _text,
                If(ctx IsNot Nothing, ctx.Dpi, 1.0F),
                _isHover,
                _isPressed OrElse _motionPressActive,
                _hasFocusVisual,
                Enabled,
                _checked,
                _contract)
        End Sub

        Protected Overrides Function OnMouseDown(
            ctx As DRAVOLIOThemeContext,
            ptPx As SKPoint,
            button As Integer) As Boolean

            ' Only the left button starts a press. The box is not toggled here; the toggle waits
            ' for a matching release in OnMouseUp.
            If button <> MouseButtons.Left Then Return False
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return False
            If Not PreciseHitTest(ctx, ptPx) Then Return False

            RequestFocus()
            _isPressed = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(
            ctx As DRAVOLIOThemeContext,
            ptPx As SKPoint,
            button As Integer) As Boolean

            If button <> MouseButtons.Left Then Return False
            Dim wasPressed = _isPressed
            _isPressed = False
            ' A toggle needs both a press that began on this control and a release inside the
            ' interactive area. Releasing outside just clears the press.
            If wasPressed AndAlso PreciseHitTest(ctx, ptPx) Then
                Toggle()
                PulsePressReleaseMotion()
                Return True
            End If

            If wasPressed Then InvalidateVisual()
            ' Reports the event as handled whenever a press was being tracked, even when it ended
            ' without a toggle.
            Return wasPressed
        End Function

        Protected Overrides Sub OnMouseMove(
            ctx As DRAVOLIOThemeContext,
            ptPx As SKPoint)

            Dim nextHover = PreciseHitTest(ctx, ptPx)
            ' Mouse moves that do not cross the interactive area's edge cause no repaint.
            If _isHover = nextHover Then
                Return
            End If
            _isHover = nextHover
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Nothing is repainted unless hover, press or a running pulse is visible.
            If Not (_isHover OrElse _isPressed OrElse _motionPressActive) Then Return
            _isHover = False
            _isPressed = False
            StopPressMotion(True)
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            If Not (_isPressed OrElse _motionPressActive) Then Return
            _isPressed = False
            StopPressMotion(True)
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnEnabledChanged()
            ' Disabling clears every transient visual, focus included. Re-enabling restores none
            ' of them, but both cases repaint.
            If Not Enabled Then ResetTransientState(True)
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnDetached()
            ResetTransientState(True)
            ' Clearing the stored bounds makes the next hit test fall back to GetPixelBounds until
            ' Render runs again.
            _lastRenderBoundsPx = SKRect.Empty
            MyBase.OnDetached()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)

            If disposing Then
                StopPressMotion(True)           ' detiene runner si está activo
                ' The painter owns Skia resources. A failure while disposing it is swallowed so
                ' the base class still disposes.
                Try : _painter.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Private Sub ResetTransientState(clearFocus As Boolean)
            ' A focus visual counts only when clearFocus is set, because otherwise it stays on
            ' screen and no repaint is needed for it.
            Dim hadVisualState = _isHover OrElse _isPressed OrElse _motionPressActive OrElse (clearFocus AndAlso _hasFocusVisual)
            _isHover = False
            _isPressed = False
            StopPressMotion(True)
            If clearFocus Then _hasFocusVisual = False
            If hadVisualState Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Starts a 0-to-1 PressRelease timeline. While it runs, the box is drawn pressed, and its
        ''' completion callback ends the pressed look. The flag is set on both sides of
        ''' StopPressMotion(False), which disposes any earlier runner without clearing the flag.
        ''' </summary>
        Private Sub PulsePressReleaseMotion()
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return
            _motionPressActive = True
            StopPressMotion(False)
            _motionPressActive = True
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PressRelease, 0.0F, 1.0F)
            _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOCheckBox.PressReleasePulse",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyPressMotionFrame,
                AddressOf CompletePressMotionFrame,
                Nothing)
            _pressPulseRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Frame values are not read. Each frame only repaints, and Render's pressed look depends
        ''' solely on _motionPressActive.
        ''' </summary>
        Private Sub ApplyPressMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            InvalidateVisual()
        End Sub

        Private Sub CompletePressMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Disposing the runner and clearing the flag here is what returns the box to its
            ' unpressed look when the pulse finishes.
            StopPressMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' False is used only when one pulse replaces another, so the pressed look stays on without
        ''' flicker between runners.
        ''' </summary>
        Private Sub StopPressMotion(clearPressed As Boolean)
            If _pressPulseRunner IsNot Nothing Then
                _pressPulseRunner.Dispose()
                _pressPulseRunner = Nothing
            End If
            If clearPressed Then _motionPressActive = False
        End Sub

        Private Function PreciseHitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' Disabled or hidden controls never report a hit, so mouse handlers and hover tracking
            ' stay inactive.
            If Not DRAVOLIOCheckBoxInteractionPolicy.CanInteract(Enabled, Visible) Then Return False

            Dim b = _lastRenderBoundsPx
            If b.Width <= 0.0F OrElse b.Height <= 0.0F Then
                b = GetPixelBounds(ctx)
            End If
            If b.Width <= 0.0F OrElse b.Height <= 0.0F Then Return False
            ' Rebuilds the layout with the same helper the painter uses, so clicks count only
            ' inside the layout's InteractiveRect, not the whole bounds.
            Dim layout = CheckBoxLayoutHelper.BuildLayout(ctx, b, _text)
            If layout.InteractiveRect.Width <= 0.0F OrElse layout.InteractiveRect.Height <= 0.0F Then Return False
            Return layout.InteractiveRect.Contains(ptPx)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                ' The fallback context has infinite available size, default density, a scale of 1
                ' and no integration context.
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.[Default], 1.0F, Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Private Shared Function NormalizeExtent(value As Single) As Single
            ' NaN, infinite and negative extents all become 0. A valid extent passes through
            ' unchanged.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        Private Shared Function NormalizeCoordinate(value As Single) As Single
            ' Only NaN and infinity are replaced. Negative coordinates are valid positions and are
            ' kept.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCheckBox
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

End Namespace
