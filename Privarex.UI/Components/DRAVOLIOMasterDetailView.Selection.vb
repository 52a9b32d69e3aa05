' Animates the selection highlight sliding from the old row to the new one. SetSelectedIndex calls
' StartSelectionMotion, which builds a transition plan and a timeline runner. The runner's frame
' and completion callbacks update the shared progress fields. Painting reads those fields through
' DrawSelectionMotionOverlay and ShouldSuppressSelectionFill. StopSelectionMotion disposes the
' runner and resets the fields; it runs on list clears, adds, empty selections and disposal.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Motion
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
            ' Any running slide is cut off first, so a new selection restarts from the row just
            ' left, not from a mid-slide position.
            StopSelectionMotion()

            ' There is no slide to or from "no selection", or to the same row. Progress is marked
            ' complete instead.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            _selectionMotionFromIndex = previousIndex
            _selectionMotionToIndex = nextIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            Dim transitionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            ' If the motion system declines to animate, the completion callback runs immediately
            ' and the new row shows at once.
            If Not transitionPlan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, NameOf(DRAVOLIOMasterDetailView) & ".Selection", transitionPlan, AddressOf InvalidateVisual, AddressOf ApplySelectionMotionFrame, AddressOf CompleteSelectionMotionFrame)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Frame values are clamped into the progress range before use.
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasSelectionMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionFromIndex = -1
            _selectionMotionToIndex = -1
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If

            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            _selectionMotionFromIndex = -1
            _selectionMotionToIndex = -1
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            ' The slide counts as active only while a runner exists and reports running; the flag
            ' alone is not enough.
            Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
        End Function

        Private Function ShouldSuppressSelectionFill(index As Integer) As Boolean
            ' During a slide, the target row's normal selection fill is skipped, so the moving
            ' overlay is the only highlight.
            Return IsSelectionMotionActive() AndAlso index = _selectionMotionToIndex
        End Function

        Private Sub DrawSelectionMotionOverlay(canvas As SKCanvas, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, accent As SKColor, isRtl As Boolean)
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsSelectionMotionActive() Then Return

            Dim fromRect As SKRect = ResolveVisibleItemRect(_selectionMotionFromIndex)
            Dim toRect As SKRect = ResolveVisibleItemRect(_selectionMotionToIndex)

            ' Both rows need rects in _hits. If either is scrolled out of view, its rect is empty
            ' and no overlay is drawn.
            If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then Return

            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)
            ' Example: from top 100 to top 160 at progress 0.25 gives top 115. The same factor is
            ' applied to every edge.
            Dim motionRect As SKRect = General.PixelSnap.SnapRect(LerpRect(fromRect, toRect, progress), dpi)

            Using fillPaint As SKPaint = New SKPaint()
                fillPaint.IsAntialias = True
                fillPaint.Style = SKPaintStyle.Fill
                ' Fill, border and accent bar use alpha 70, 116 and 230 out of 255 on the accent
                ' colour.
                fillPaint.Color = accent.WithAlpha(70)
                canvas.DrawRoundRect(motionRect, plan.ItemRadiusPx, plan.ItemRadiusPx, fillPaint)
            End Using

            Using borderPaint As SKPaint = New SKPaint()
                borderPaint.IsAntialias = True
                borderPaint.Style = SKPaintStyle.Stroke
                borderPaint.StrokeWidth = Math.Max(1.0F, dpi)
                borderPaint.Color = accent.WithAlpha(116)
                canvas.DrawRoundRect(motionRect, plan.ItemRadiusPx, plan.ItemRadiusPx, borderPaint)
            End Using

            ' A bar 2 dip wide, inset 10 dip top and bottom, on the leading edge: left in
            ' left-to-right layout, right in right-to-left.
            Dim accentRect As SKRect = If(isRtl, New SKRect(motionRect.Right - 4.0F * dpi, motionRect.Top + 10.0F * dpi, motionRect.Right - 2.0F * dpi, motionRect.Bottom - 10.0F * dpi), New SKRect(motionRect.Left + 2.0F * dpi, motionRect.Top + 10.0F * dpi, motionRect.Left + 4.0F * dpi, motionRect.Bottom - 10.0F * dpi))

            Using accentPaint As SKPaint = New SKPaint()
                accentPaint.IsAntialias = True
                accentPaint.Style = SKPaintStyle.Fill
                accentPaint.Color = accent.WithAlpha(230)
                canvas.DrawRoundRect(accentRect, 2.0F * dpi, 2.0F * dpi, accentPaint)
            End Using
        End Sub

        Private Function ResolveVisibleItemRect(index As Integer) As SKRect
            If index < 0 Then Return SKRect.Empty

            For Each hit As MasterDetailItemHit In _hits
                If hit IsNot Nothing AndAlso hit.Index = index Then Return hit.Rect
            Next

            Return SKRect.Empty
        End Function

        Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            Dim factor As Single = DRAVOLIOMotionSystem.ClampProgress(progress)

            Return New SKRect(fromRect.Left + (toRect.Left - fromRect.Left) * factor, fromRect.Top + (toRect.Top - fromRect.Top) * factor, fromRect.Right + (toRect.Right - fromRect.Right) * factor, fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * factor)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The runner is disposed before base disposal, so no runner with callbacks into this
            ' view outlives it.
            StopSelectionMotion()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
