' Advances a tooltip's state by one frame. It resolves delayed show and hide requests, eases the
' anchor and the opacity toward their targets, and reports whether anything changed so the caller
' knows to redraw. Advance runs in a fixed order. A pointer leaving the hover rect cancels a
' pending show and starts fading at once. Then the show delay and hide grace are checked against
' the visual clock, and then the motion steps run. Callers must set PendingShowStartedUtc or
' PendingHideStartedUtc together with the matching flag, because the default MinValue start makes
' the delay count as already elapsed.
Imports SkiaSharp
Imports Privarex.UI.Motion
Imports Privarex.UI.Timing

Namespace Controls
    Friend NotInheritable Class DRAVOLIOTooltipTimeline
        Friend Const HoverDelayMs As Integer = 300
        Friend Const HideGraceMs As Integer = 110
        Friend Const StickyMoveToleranceClientPx As Single = 10S
        Friend Const HoverRectInflatePx As Single = 2S
        Friend Const AnchorSnapEpsilonPx As Single = 0.04F

        Friend Function Advance(s As DRAVOLIOTooltipState, deltaMs As Integer) As Boolean
            If s Is Nothing Then Return False

            Dim changed = False
            Dim nowUtc = DRAVOLIOVisualClock.UtcNow()
            Dim frameDeltaMs = DRAVOLIOMotionSystem.NormalizeFrameDeltaMs(deltaMs)

            ' Leaving the hover rect hides without waiting for the hide grace: the target opacity
            ' drops to zero right away and any pending hide is dropped. The check uses
            ' AnchorClientPx as the pointer position.
            If s.HasHoverRect AndAlso Not IsPointerInsideHoverRect(s, s.AnchorClientPx) Then
                s.PendingShow = False
                If s.IsOpen OrElse s.TargetOpacity > 0S OrElse s.Opacity > 0.01F Then
                    s.PendingHide = False
                    s.IsOpen = False
                    s.TargetOpacity = 0S
                    changed = True
                End If
            End If

            If s.PendingShow Then
                ' Once the hover delay has elapsed, the pending text becomes visible and fading in
                ' begins; a pending hide is cancelled at the same time.
                Dim ms = (nowUtc - s.PendingShowStartedUtc).TotalMilliseconds
                If ms >= DRAVOLIOTooltipVisualPolicy.NormalizeHoverDelayMs(DRAVOLIOTooltipTimeline.HoverDelayMs) Then
                    s.PendingShow = False
                    s.PendingHide = False
                    s.IsOpen = True
                    s.TargetOpacity = 1S
                    s.VisibleText = s.PendingShowText
                    changed = True
                End If
            End If

            If s.PendingHide Then
                Dim msH = (nowUtc - s.PendingHideStartedUtc).TotalMilliseconds
                If msH >= DRAVOLIOTooltipVisualPolicy.NormalizeHideGraceMs(DRAVOLIOTooltipTimeline.HideGraceMs) Then
                    s.PendingHide = False
                    s.IsOpen = False
                    s.TargetOpacity = 0S
                    changed = True
                End If
            End If

            If s.HasAnchor Then
                Dim dx = s.AnchorClientPx.X - s.SmoothAnchorClientPx.X
                Dim dy = s.AnchorClientPx.Y - s.SmoothAnchorClientPx.Y
                ' Eases the smoothed anchor by a fraction of the remaining distance each frame,
                ' and snaps it exactly once it is within 0.04 px on both axes. For example, a 10
                ' px gap with a frame progress of 0.3 moves 3 px and leaves 7.
                If Math.Abs(dx) > AnchorSnapEpsilonPx OrElse Math.Abs(dy) > AnchorSnapEpsilonPx Then
                    Dim frameProgress = DRAVOLIOMotionSystem.ResolveFrameProgress(DRAVOLIOMotionTokenId.ValueChange, frameDeltaMs)
                    s.SmoothAnchorClientPx.X += dx * frameProgress
                    s.SmoothAnchorClientPx.Y += dy * frameProgress
                    changed = True
                ElseIf s.SmoothAnchorClientPx.X <> s.AnchorClientPx.X OrElse s.SmoothAnchorClientPx.Y <> s.AnchorClientPx.Y Then
                    s.SmoothAnchorClientPx = s.AnchorClientPx
                    changed = True
                End If
            End If

            Dim delta = s.TargetOpacity - s.Opacity
            If Math.Abs(delta) > 0.01F Then
                ' Rising opacity uses the hover-enter motion and falling opacity the hover-exit
                ' motion; within 0.01 of the target, the value snaps.
                Dim frameProgress = DRAVOLIOMotionSystem.ResolveFrameProgress(
                    If(s.TargetOpacity >= s.Opacity, DRAVOLIOMotionTokenId.HoverEnter, DRAVOLIOMotionTokenId.HoverExit),
                    frameDeltaMs)
                s.Opacity += delta * frameProgress
                changed = True
            ElseIf s.Opacity <> s.TargetOpacity Then
                s.Opacity = s.TargetOpacity
                changed = True
            End If

            ' After fading out fully, opacity is forced to exactly zero and the visible text is
            ' cleared. The layout engine then gets no text and reports an empty panel unless a
            ' show is pending.
            If s.Opacity <= 0.001F AndAlso s.TargetOpacity <= 0S Then
                If s.Opacity <> 0S Then
                    s.Opacity = 0S
                    changed = True
                End If
                If Not String.IsNullOrEmpty(s.VisibleText) Then
                    s.VisibleText = String.Empty
                    changed = True
                End If
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Without a hover rect every point counts as inside, and a hover rect that is flagged but
        ''' empty contains nothing. The rect is grown on each side by the policy's inflate amount
        ''' before the test.
        ''' </summary>
        Friend Shared Function IsPointerInsideHoverRect(s As DRAVOLIOTooltipState, pt As SKPoint) As Boolean
            If s Is Nothing Then Return False
            If Not s.HasHoverRect Then Return True
            If s.HoverRectClientPx.IsEmpty Then Return False

            Dim inflate = DRAVOLIOTooltipVisualPolicy.ResolveHoverRectInflatePx(HoverRectInflatePx)
            Dim r = New SKRect(
                s.HoverRectClientPx.Left - inflate,
                s.HoverRectClientPx.Top - inflate,
                s.HoverRectClientPx.Right + inflate,
                s.HoverRectClientPx.Bottom + inflate)
            Return r.Contains(pt)
        End Function

        ''' <summary>
        ''' Euclidean distance between two points.
        ''' </summary>
        Friend Shared Function Distance(a As SKPoint, b As SKPoint) As Single
            Dim dx = a.X - b.X
            Dim dy = a.Y - b.Y
            Return CSng(Math.Sqrt(dx * dx + dy * dy))
        End Function
    End Class
End Namespace
