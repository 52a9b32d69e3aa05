' Animates the selection moving from one chip to another: a timeline runner from the motion system
' drives a progress value from 0 to 1, and on each frame the render pass interpolates a capsule
' between the two chips' last laid-out rectangles and paints it over the chips. While the move is
' active the destination chip drops its static selected fill, so only the capsule shows the
' selection. Starting a new move disposes any running one first, and completion or disposal resets
' the from/to indices and progress.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Motion

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTagInput

#Region "Motion"
    ''' <summary>
    ''' The local flag turns repeated Dispose calls into no-ops; the runner is disposed and the
    ''' motion state reset before the base class tears down.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If _disposedLocal Then Return
        _disposedLocal = True
        StopTagInputSelectionMotion(True)
        MyBase.Dispose(disposing)
    End Sub

    Private Sub StartTagInputSelectionMotion(previousIndex As Integer, nextIndex As Integer)
        ' Only the runner is dropped here; the from/to fields are overwritten just below when a
        ' move starts.
        StopTagInputSelectionMotion(False)
        ' A negative index on either side (no selection before or after) or an unchanged index
        ' gives no move; progress is set to 1 and the overlay stays off.
        If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
            _hasTagSelectionMotion = False
            _tagSelectionProgress = 1.0F
            Return
        End If

        _tagSelectionFromIndex = previousIndex
        _tagSelectionToIndex = nextIndex
        _tagSelectionProgress = 0.0F
        _hasTagSelectionMotion = True

        Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
        ' When the plan says not to animate, completing at once resets the state, so the chip
        ' shows its ordinary selected fill.
        If Not plan.ShouldAnimate Then
            CompleteTagInputSelectionMotionFrame(Nothing)
            Return
        End If

        ' The callbacks invalidate on each tick, store each frame's progress and reset on
        ' completion; the runner is owned here and released through StopTagInputSelectionMotion.
        _tagSelectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me, "DRAVOLIOTagInput.Selection", plan,
            AddressOf InvalidateVisual,
            AddressOf ApplyTagInputSelectionMotionFrame,
            AddressOf CompleteTagInputSelectionMotionFrame,
            Nothing)
        _tagSelectionRunner.Start()
        InvalidateVisual()
    End Sub

    Private Sub ApplyTagInputSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        _tagSelectionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        _hasTagSelectionMotion = True
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' The frame argument is not read, so this also works when called with Nothing for an immediate
    ''' finish.
    ''' </summary>
    Private Sub CompleteTagInputSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        StopTagInputSelectionMotion(True)
        InvalidateVisual()
    End Sub

    Private Sub StopTagInputSelectionMotion(resetState As Boolean)
        If _tagSelectionRunner IsNot Nothing Then
            _tagSelectionRunner.Dispose()
            _tagSelectionRunner = Nothing
        End If
        If resetState Then
            _tagSelectionFromIndex = -1
            _tagSelectionToIndex = -1
            _tagSelectionProgress = 1.0F
            _hasTagSelectionMotion = False
        End If
    End Sub

    ''' <summary>
    ''' True only for the destination chip while a move is active, letting DrawTag skip its static
    ''' selected fill.
    ''' </summary>
    Private Function ShouldSuppressTagInputSelectionFill(index As Integer) As Boolean
        Return _hasTagSelectionMotion AndAlso index = _tagSelectionToIndex
    End Function

    Private Sub DrawTagInputSelectionMotionOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, plan As DRAVOLIOTagInputLayoutPlan)
        If canvas Is Nothing OrElse Not _hasTagSelectionMotion OrElse _lastTagRects Is Nothing Then Return
        ' Both indices are checked against the last render's rects because a chip past the bottom
        ' edge has no rect, and tags may have been removed since the move started.
        If _tagSelectionFromIndex < 0 OrElse _tagSelectionFromIndex >= _lastTagRects.Length Then Return
        If _tagSelectionToIndex < 0 OrElse _tagSelectionToIndex >= _lastTagRects.Length Then Return

        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, SKRect.Empty, SizeIntent))
        Dim fromRect = _lastTagRects(_tagSelectionFromIndex)
        Dim toRect = _lastTagRects(_tagSelectionToIndex)
        ' Collapsed rects of 1 px or less are skipped rather than drawn as a sliver.
        If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse
           toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then Return

        ' A capsule moves between the previously and the newly selected chip.
        ' `_lastTagRects` stays the single source for render and hit testing.
        Dim capsuleRect = PixelSnap.SnapRectHalf(LerpRect(fromRect, toRect, DRAVOLIOMotionSystem.ClampProgress(_tagSelectionProgress)))
        Dim radiusPx = PixelSnap.SafeRadius(layoutPlan.TagRadiusPx)
        ' Alpha 95 equals the static selected fill in DrawTag, so at progress 1 the capsule looks
        ' like the chip fill it stands in for.
        Using actPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveAccentColor(ctx).WithAlpha(95),
            .BlendMode = SKBlendMode.SrcOver
        }
            canvas.DrawRoundRect(capsuleRect, radiusPx, radiusPx, actPaint)
        End Using

        Using contourPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, layoutPlan.Dpi),
            .Color = ResolvePrimaryTextColor(ctx).WithAlpha(182)
        }
            ' The contour is drawn on a rect pulled in by one DPI-scaled pixel on every side, so
            ' it sits inside the capsule fill instead of on its edge.
            canvas.DrawRoundRect(Inset(capsuleRect, 1.0F * layoutPlan.Dpi), radiusPx, radiusPx, contourPaint)
        End Using
    End Sub

    Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
        Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
    End Function

    Private Shared Function LerpRect(ByVal fromRect As SKRect, ByVal toRect As SKRect, ByVal progress As Single) As SKRect
        Dim t = DRAVOLIOMotionSystem.ClampProgress(progress)
        ' Each edge moves linearly, e.g. from.Left 10, to.Left 110 at progress 0.25 gives 35;
        ' clamping keeps overshooting frames from pushing the capsule past either chip.
        Return New SKRect(
            fromRect.Left + (toRect.Left - fromRect.Left) * t,
            fromRect.Top + (toRect.Top - fromRect.Top) * t,
            fromRect.Right + (toRect.Right - fromRect.Right) * t,
            fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * t)
    End Function
#End Region

End Class
End Namespace
