' Computes the rectangles of a vertical scrollbar on the right edge of a host rectangle: square up
' and down arrows at the ends, the track between them, and a thumb sized and placed by the scroll
' state. All rectangles are snapped to half pixels. Compute returns all-empty geometry when there
' is nothing to scroll, so hit tests against it find nothing.
Imports SkiaSharp

Imports Privarex.UI.General

Namespace Scroll

    Friend NotInheritable Class ScrollbarLayout

        Friend Structure Geometry
            Friend Thickness As Single
            Friend UpRect As SKRect
            Friend DownRect As SKRect
            Friend TrackRect As SKRect
            Friend ThumbRect As SKRect
        End Structure

        Private ReadOnly _metrics As ScrollMetrics

        Friend Sub New(metrics As ScrollMetrics)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            _metrics = metrics
        End Sub

        ''' <summary>
        ''' Bar thickness comes from the metrics with a minimum of 1 and sets both the width and the
        ''' arrow height; the thumb is then placed inside the finished track.
        ''' </summary>
        Friend Function Compute(hostRect As SKRect,
                                contentHeight As Single,
                                viewportHeight As Single,
                                model As ScrollModel) As Geometry

            hostRect = PixelSnap.SnapRectHalf(hostRect)

            Dim g As Geometry = Nothing
            g = New Geometry()

            ' Same scroll conditions the controller checks, except MaxPosition.
            If hostRect.IsEmpty OrElse viewportHeight <= 0.0F OrElse contentHeight <= viewportHeight OrElse model Is Nothing Then
                g.Thickness = 0.0F
                g.UpRect = SKRect.Empty
                g.DownRect = SKRect.Empty
                g.TrackRect = SKRect.Empty
                g.ThumbRect = SKRect.Empty
                Return g
            End If

            Dim bar As Single = Math.Max(1.0F, CSng(_metrics.TrackThickness))
            bar = PixelSnap.SnapHalf(bar)

            g.Thickness = bar

            g.UpRect = PixelSnap.SnapRectHalf(New SKRect(hostRect.Right - bar, hostRect.Top,
                        hostRect.Right, hostRect.Top + bar))

            g.DownRect = PixelSnap.SnapRectHalf(New SKRect(hostRect.Right - bar, hostRect.Bottom - bar,
                          hostRect.Right, hostRect.Bottom))

            g.TrackRect = PixelSnap.SnapRectHalf(New SKRect(hostRect.Right - bar, hostRect.Top + bar,
                           hostRect.Right, hostRect.Bottom - bar))

            g.ThumbRect = ComputeThumbRect(g.TrackRect, contentHeight, viewportHeight, model.Position, model.MaxPosition)

            Return g
        End Function

        ''' <summary>
        ''' Thumb height is track height times viewport/content, clamped between ThumbMinSize and
        ''' the track height; the top moves across the remaining travel by position/maxPosition.
        ''' Example: track 200, viewport 400, content 1600 gives height 50 and travel 150; position
        ''' 300 of 1200 puts the top 37.5 below the track top.
        ''' </summary>
        Friend Function ComputeThumbRect(track As SKRect,
                                         contentHeight As Single,
                                         viewportHeight As Single,
                                         position As Integer,
                                         maxPosition As Integer) As SKRect
            If track.Height <= 0.0F OrElse contentHeight <= 0.0F OrElse viewportHeight <= 0.0F Then
                Return SKRect.Empty
            End If

            Dim vis As Single = viewportHeight / contentHeight
            vis = Clamp01(vis)

            Dim h As Single = track.Height * vis
            Dim minH As Single = _metrics.ThumbMinSize

            If h < minH Then h = minH
            If h > track.Height Then h = track.Height

            Dim trav As Single = track.Height - h
            Dim norm As Single = 0.0F

            ' A maxPosition of 0 or less leaves the thumb at the top of the track.
            If maxPosition > 0 Then
                norm = position / CSng(maxPosition)
            End If

            norm = Clamp01(norm)

            h = PixelSnap.SnapHalf(h)

            Dim top As Single = PixelSnap.SnapHalf(track.Top + (trav * norm))

            Return PixelSnap.SnapRectHalf(New SKRect(track.Left, top, track.Right, top + h))
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class

End Namespace
