' Draws the button and turns host input into state changes. Each input hook passes the current
' DRAVOLIOButtonState to the interaction controller, which returns a new state and an invalidate
' flag. ApplyResult stores that state and repaints, and a reported click is forwarded to
' PerformClick. A press pulse timeline sets _motionPressActive, which Render merges into the
' painted state, so a keyboard or very short mouse press still appears pressed until the pulse
' completes or is cancelled. The sizing helpers measure the effective label and delegate the rest
' to DRAVOLIOIntrinsicControlSizeMetrics, and Dispose stops the pulse and releases the renderer.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Components
Imports Privarex.UI.Composition
Imports Privarex.UI.Architecture
Imports Privarex.UI.Rendering
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports System.Windows.Forms

Namespace Controls
Partial Public NotInheritable Class DRAVOLIOButton

    ' ============================================================
    ' Render
    ' ============================================================

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Bounds of one pixel or less in either direction are skipped, as there is nothing useful
        ' to draw.
        If pixelBounds.IsEmpty OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        ' Bounds are snapped to the half-pixel grid so one-pixel strokes land crisply.
        Dim density As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim snappedBounds As SKRect = PixelSnap.SnapRectHalf(pixelBounds)

        Dim effectiveState As DRAVOLIOButtonState = _state
        ' The enabled flag is recomputed from the current policy at paint time, instead of
        ' trusting whatever the stored state last received.
        effectiveState.IsEnabled = CanRenderAsEnabled()
        ' A running press pulse forces the pressed look, but only while the button is enabled.
        If _motionPressActive AndAlso effectiveState.IsEnabled Then
            effectiveState.IsPressed = True
        End If

        _renderer.RenderSingle(
            canvas,
            ctx,
            snappedBounds,
            density,
            BuildButtonSpec(),
            effectiveState,
            _contract,
            _drawIcon,
            If(_drawIconEmphasis, _drawIcon),
            _iconPlacement)
    End Sub

    ' ============================================================
    ' Base control input hooks
    ' ============================================================

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Dim containsPoint As Boolean = HitTest(ctx, ptPx)
        ' Moves outside the button still reach the controller, so hover can be cleared.
        Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseMove(_state, CanRenderAsEnabled(), containsPoint)
        ApplyResult(result)
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the left button is handled; returning False leaves other buttons for the host.
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        Dim containsPoint As Boolean = HitTest(ctx, ptPx)

        ' The controller is called even for presses outside the bounds, so it can update its
        ' state. Focus is requested before the result is applied.
        Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseDown(_state, CanRenderAsEnabled(), containsPoint)
        If containsPoint AndAlso CanActivate() Then
            RequestFocus()
        End If
        ApplyResult(result)

        If containsPoint AndAlso CanActivate() Then
            PulsePressMotion()
        End If

        ' The press is claimed only when it landed inside and the button can activate.
        Return containsPoint AndAlso CanActivate()
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        Dim containsPoint As Boolean = HitTest(ctx, ptPx)

        ' Whether a release counts as a click is decided by the controller from the stored state;
        ' this method only acts on IsClick.
        Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseUp(_state, CanRenderAsEnabled(), containsPoint)
        ApplyResult(result)

        If result.IsClick Then
            PerformClick()
        End If

        ' A release is reported as handled when it produced a click or a visual change.
        Return result.IsClick OrElse result.ShouldInvalidate
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Leaving is treated as a move to a point outside the button.
        Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseMove(_state, CanRenderAsEnabled(), False)
        ApplyResult(result)
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ' The pulse is stopped and the pressed flag cleared before the cancel result is applied,
        ' so no pressed frame survives a cancel.
        StopPressMotion(True)
        ApplyResult(_interactionController.HandleCancel(_state))
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        StopPressMotion(True)
        ApplyResult(_interactionController.HandleHostLostFocus(_state))
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
        Select Case keyCode
            ' Space and Enter activate. If the button cannot activate, it returns False so the
            ' host can route the key elsewhere.
            Case Keys.Space, Keys.Enter
                If Not CanActivate() Then
                    Return False
                End If

                RequestFocus()
                Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleKeyboardActivate(_state, CanRenderAsEnabled())
                ApplyResult(result)
                ' A keyboard press has no held button, so the pulse supplies the brief pressed
                ' look.
                PulsePressMotion()

                If result.IsClick Then
                    PerformClick()
                End If

                Return True

            Case Keys.Escape
                ' Escape is always reported as handled, even when nothing was pressed.
                StopPressMotion(True)
                ApplyResult(_interactionController.HandleCancel(_state))
                Return True

            Case Else
                Return False
        End Select
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' A busy button with DisableWhileBusy set fails CanRenderAsEnabled and so refuses focus.
        Return Me.Visible AndAlso
               CanRenderAsEnabled() AndAlso
               DRAVOLIOFocusResolver.CanReceiveKeyboardFocus(_contract)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return Me.Visible AndAlso
               CanRenderAsEnabled() AndAlso
               DRAVOLIOFocusResolver.CanReceivePointerFocus(_contract)
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleFocus(_state)
        ApplyResult(result)
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        StopPressMotion(True)
        Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleBlur(_state)
        ApplyResult(result)
    End Sub

    Protected Overrides Sub OnEnabledChanged()
        ' Disabling ends any press pulse, so a disabled button never paints as pressed.
        If Not CanRenderAsEnabled() Then
            StopPressMotion(True)
        End If
        ApplyResult(_interactionController.HandleEnabledChanged(_state, CanRenderAsEnabled()))
    End Sub

    Private Sub ApplyResult(result As DRAVOLIOButtonInteractionResult)
        ' The returned state replaces the stored one wholesale.
        _state = result.State
        If result.ShouldInvalidate Then
            InvalidateVisual()
        End If
    End Sub

    ' ============================================================
    ' Effective interaction policy
    ' ============================================================

    Private Function CanRenderAsEnabled() As Boolean
        ' Unlike CanActivate, this ignores Visible.
        Return DRAVOLIOButtonActivationPolicy.CanRenderAsEnabled(Me.Enabled, _isBusy, _disableWhileBusy)
    End Function

    ''' <summary>
    ''' Called by the IsBusy and DisableWhileBusy setters, so busy transitions update the stored
    ''' enabled flag.
    ''' </summary>
    Private Sub SyncInteractionEnabledState()
        ApplyResult(_interactionController.HandleEnabledChanged(_state, CanRenderAsEnabled()))
    End Sub

    Private Function BuildButtonSpec() As DRAVOLIOButtonSpec
        ' Rebuilt on every render from the current fields; the text is the policy's effective
        ' label.
        Return New DRAVOLIOButtonSpec(
            DRAVOLIOButtonActivationPolicy.EffectiveText(_text, _busyText, _isBusy),
            DRAVOLIOButtonActivationPolicy.NormalizePersonality(_personality),
            DRAVOLIOButtonActivationPolicy.NormalizeIntent(_intent),
            _isDefaultButton,
            _isSelected,
            CanRenderAsEnabled())
    End Function

    ' ============================================================
    ' Coordinate helper
    ' ============================================================

    Private Function ToLocalPoint(ctx As DRAVOLIOThemeContext, surfacePoint As SKPoint) As SKPoint
        ' Converts a surface point to control-local space. For example, the point (110, 60) with
        ' bounds starting at (100, 50) gives (10, 10).
        Dim surfaceBounds As SKRect = GetPixelBounds(ctx)
        Return New SKPoint(surfacePoint.X - surfaceBounds.Left, surfacePoint.Y - surfaceBounds.Top)
    End Function

    Private Function GetLocalPixelBounds(ctx As DRAVOLIOThemeContext) As SKRect
        ' A rectangle of the same size as the control, with its origin at zero.
        Dim surfaceBounds As SKRect = GetPixelBounds(ctx)
        Return New SKRect(0.0F, 0.0F, surfaceBounds.Width, surfaceBounds.Height)
    End Function

    Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext) As SKSize
        ' The effective label is measured at unbounded width in the button text style.
        Dim textMeasure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            context.IntegrationContext,
            DRAVOLIOButtonActivationPolicy.EffectiveText(_text, _busyText, _isBusy),
            DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
            Single.PositiveInfinity,
            False)

        Dim hasText As Boolean = Not String.IsNullOrEmpty(DRAVOLIOButtonActivationPolicy.EffectiveText(_text, _busyText, _isBusy))
        ' True only for Left or Right placement; every other placement passes False.
        Dim iconLeading As Boolean = _iconPlacement = DRAVOLIOButtonIconPlacement.Left OrElse
                                     _iconPlacement = DRAVOLIOButtonIconPlacement.Right

        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveButtonDesiredSize(
            textMeasure.Size,
            hasText,
            HasIcon,
            iconLeading,
            _preferredWidth,
            _preferredHeight,
            _minWidth,
            _minHeight)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing context is replaced by unbounded space, default density, a scale of 1 and no
        ' integration context.
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Private Shared Function NormalizeExtent(value As Single) As Single
        Return DRAVOLIOButtonActivationPolicy.NormalizeExtent(value)
    End Function

    Private Shared Function NormalizeCoordinate(value As Single) As Single
        Return DRAVOLIOButtonActivationPolicy.NormalizeCoordinate(value)
    End Function

    Private Shared Function NormalizeIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
        Return DRAVOLIOButtonActivationPolicy.NormalizeIntent(value)
    End Function

    Private Shared Function NormalizePersonality(value As DRAVOLIOButtonPersonality) As DRAVOLIOButtonPersonality
        Return DRAVOLIOButtonActivationPolicy.NormalizePersonality(value)
    End Function

    Private Shared Function NormalizeIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButtonIconPlacement
        Return DRAVOLIOButtonActivationPolicy.NormalizeIconPlacement(value)
    End Function

    ' ============================================================
    ' Optional motion helper
    ' ============================================================

    Private Sub PulsePressMotion()
        ' Restarting disposes any running pulse without clearing the pressed flag, so repeated
        ' presses show no unpressed gap between pulses.
        _motionPressActive = True
        StopPressMotion(False)
        _motionPressActive = True

        ' The pulse runs the press-down motion token from 0 to 1.
        Dim pressPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.PressDown,
            0.0F,
            1.0F)

        ' The runner repaints on request, repaints on each frame and, on completion, stops itself
        ' and clears the pressed flag.
        _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            "DRAVOLIOButton.PressPulse",
            pressPlan,
            AddressOf InvalidateVisual,
            AddressOf ApplyPressMotionFrame,
            AddressOf CompletePressMotionFrame,
            Nothing)
        _pressPulseRunner.Start()
        InvalidateVisual()
    End Sub

    Private Sub ApplyPressMotionFrame(frame As DRAVOLIOMotionFrame)
        ' Frames only trigger repaints; the pressed look comes from _motionPressActive, not from
        ' frame values.
        If frame Is Nothing Then
            Return
        End If

        ' Motion frames may request a repaint safe point, but canonical
        ' interaction state remains owned by DRAVOLIOButtonState. Do not invalidate
        ' the full tree from a repeating timeline frame: that made hover/press
        ' feedback recompute every sibling control.
        InvalidateVisual()
    End Sub

    Private Sub CompletePressMotionFrame(frame As DRAVOLIOMotionFrame)
        ' Completion disposes the runner and clears the pressed flag, which ends the pressed look.
        StopPressMotion(True)
        InvalidateVisual()
    End Sub

    Private Sub StopPressMotion(ByVal clearPressed As Boolean)
        ' The runner is disposed and the field set to Nothing, so a second call does nothing
        ' further with it.
        If _pressPulseRunner IsNot Nothing Then
            _pressPulseRunner.Dispose()
            _pressPulseRunner = Nothing
        End If

        If clearPressed Then
            _motionPressActive = False
        End If
    End Sub

    ' ============================================================
    ' IDisposable
    ' ============================================================

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Cleanup runs only on explicit disposal. A renderer failure is swallowed so the base
        ' Dispose still runs.
        If disposing Then
            StopPressMotion(True)
            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    Nothing,
                    NameOf(Dispose),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Buttons\DRAVOLIOButton\Control\DRAVOLIOButton.Lifetime.vb",
                    30)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
