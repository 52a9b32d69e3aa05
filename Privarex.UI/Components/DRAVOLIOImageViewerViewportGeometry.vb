' Shared math for the image viewer's viewport, all in the pixel space of a SkiaSharp content
' rectangle. ResolveFitZoom picks a starting zoom, and ResolveDisplayedRect places the scaled
' image from a zoom and a pan. ClampPan and CanPan limit panning to the part of the image that
' overflows the viewport, and ApplyCursorAnchoredZoom recomputes the pan when the zoom changes.
' Pan is the offset of the image centre from the content centre, and the caller holds zoom and
' pan.
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOImageViewerViewportGeometry

        Private Sub New()
        End Sub

        Friend Shared Function ResolveFitZoom(contentRect As SKRect,
                                              imageWidth As Integer,
                                              imageHeight As Integer,
                                              rotationDegrees As Integer,
                                              Optional fitMode As DRAVOLIOImageViewerImageFitMode = DRAVOLIOImageViewerImageFitMode.Cover) As Single
            Dim result As Single
            ' A content area of one pixel or less, or an image with no size, falls back to a zoom
            ' of 1.
            If contentRect.Width <= 1 OrElse contentRect.Height <= 1 OrElse imageWidth <= 0 OrElse imageHeight <= 0 Then
                result = 1.0F
            Else
                ' Any rotation that is not a multiple of 180 degrees, such as 90 or 270, lays the
                ' image on its side, so width and height trade places before fitting.
                Dim swap As Boolean = rotationDegrees Mod 180 <> 0
                Dim viewW As Single = If(swap, imageHeight, imageWidth)
                Dim viewH As Single = If(swap, imageWidth, imageHeight)

                If viewW <= 0 OrElse viewH <= 0 Then
                    result = 1.0F
                Else
                    Dim fit As Single
                    ' Example: content 800x600 and an image 400x300 rotated 90 give a view of
                    ' 300x400. Contain takes min(2.667, 1.5) = 1.5, which shows the whole image.
                    ' Cover, the default, takes max = 2.667, which fills the area and crops.
                    If fitMode = DRAVOLIOImageViewerImageFitMode.Contain Then
                        fit = Math.Min(contentRect.Width / viewW, contentRect.Height / viewH)
                    Else
                        fit = Math.Max(contentRect.Width / viewW, contentRect.Height / viewH)
                    End If
                    If Single.IsNaN(fit) OrElse Single.IsInfinity(fit) Then fit = 1.0F
                    ' The fit is held within 0.02 to 8, so a tiny image in a large area stops at
                    ' 8.
                    result = Math.Max(0.02F, Math.Min(8.0F, fit))
                End If
            End If
            Return result
        End Function

        Friend Shared Function ResolveDisplayedRect(contentRect As SKRect,
                                                    imageWidth As Integer,
                                                    imageHeight As Integer,
                                                    rotationDegrees As Integer,
                                                    zoom As Single,
                                                    panX As Single,
                                                    panY As Single) As SKRect
            Dim result As SKRect
            If imageWidth <= 0 OrElse imageHeight <= 0 OrElse contentRect.Width <= 1 OrElse contentRect.Height <= 1 Then
                result = SKRect.Empty
            Else
                Dim swap As Boolean = rotationDegrees Mod 180 <> 0
                Dim viewW = If(swap, imageHeight, imageWidth) * zoom
                Dim viewH = If(swap, imageWidth, imageHeight) * zoom
                ' The image centre is the content centre moved by the pan, and the rectangle
                ' extends half the scaled size each way. With a swapped rotation it is the bounds
                ' of the turned image.
                Dim cx = contentRect.MidX + panX
                Dim cy = contentRect.MidY + panY

                result = New SKRect(cx - viewW / 2.0F,
                                    cy - viewH / 2.0F,
                                    cx + viewW / 2.0F,
                                    cy + viewH / 2.0F)
            End If
            Return result
        End Function

        Friend Shared Sub ClampPan(contentRect As SKRect,
                                    imageWidth As Integer,
                                    imageHeight As Integer,
                                    rotationDegrees As Integer,
                                    zoom As Single,
                                    ByRef panX As Single,
                                    ByRef panY As Single)
            If contentRect.Width <= 1 OrElse contentRect.Height <= 1 OrElse imageWidth <= 0 OrElse imageHeight <= 0 Then
                panX = 0.0F
                panY = 0.0F
                Return
            End If

            Dim swap As Boolean = rotationDegrees Mod 180 <> 0
            Dim viewW = If(swap, imageHeight, imageWidth) * zoom
            Dim viewH = If(swap, imageWidth, imageHeight) * zoom
            ' The pan limit on each axis is half the amount by which the scaled image overflows
            ' the viewport. An image of 400x300 at zoom 3 in 800x600 becomes 1200x900, so panX
            ' stays in -200..200 and panY in -150..150.
            Dim maxX = Math.Max(0.0F, (viewW - contentRect.Width) / 2.0F)
            Dim maxY = Math.Max(0.0F, (viewH - contentRect.Height) / 2.0F)

            ' An overflow of half a pixel or less counts as none and recentres that axis, so an
            ' image that fits stays centred.
            If maxX <= 0.5F Then
                panX = 0.0F
            Else
                panX = Math.Max(-maxX, Math.Min(maxX, panX))
            End If

            If maxY <= 0.5F Then
                panY = 0.0F
            Else
                panY = Math.Max(-maxY, Math.Min(maxY, panY))
            End If
        End Sub

        Friend Shared Function CanPan(contentRect As SKRect,
                                      imageWidth As Integer,
                                      imageHeight As Integer,
                                      rotationDegrees As Integer,
                                      zoom As Single) As Boolean
            Dim result As Boolean
            If contentRect.Width <= 1 OrElse contentRect.Height <= 1 OrElse imageWidth <= 0 OrElse imageHeight <= 0 Then
                result = False
            Else
                ' Measures the image with zero pan. It reports True when either side exceeds the
                ' content by more than half a pixel.
                Dim displayed = ResolveDisplayedRect(contentRect, imageWidth, imageHeight, rotationDegrees, zoom, 0.0F, 0.0F)
                result = displayed.Width > contentRect.Width + 0.5F OrElse displayed.Height > contentRect.Height + 0.5F
            End If
            Return result
        End Function

        Friend Shared Sub ApplyCursorAnchoredZoom(contentRect As SKRect,
                                                   anchorPx As SKPoint,
                                                   oldZoom As Single,
                                                   newZoom As Single,
                                                   ByRef panX As Single,
                                                   ByRef panY As Single)
            ' A bad content size, or a zero, negative, NaN or infinite zoom, leaves the pan
            ' unchanged. This also keeps the division below from failing.
            If contentRect.Width <= 1 OrElse contentRect.Height <= 1 OrElse
               oldZoom <= 0.0F OrElse Single.IsNaN(oldZoom) OrElse Single.IsInfinity(oldZoom) OrElse
               newZoom <= 0.0F OrElse Single.IsNaN(newZoom) OrElse Single.IsInfinity(newZoom) Then
                Return
            End If

            Dim oldCenterX = contentRect.MidX + panX
            Dim oldCenterY = contentRect.MidY + panY
            Dim zoomRatio = newZoom / oldZoom
            ' Moves the centre so that the image point under the anchor stays under it. With
            ' centre (400,300), zero pan, anchor x 600 and zoom going from 1 to 2, the new centre
            ' x is 600 - 200*2 = 200, so panX becomes -200. The result is not clamped here;
            ' ClampPan can limit it.
            Dim newCenterX = anchorPx.X - (anchorPx.X - oldCenterX) * zoomRatio
            Dim newCenterY = anchorPx.Y - (anchorPx.Y - oldCenterY) * zoomRatio

            panX = newCenterX - contentRect.MidX
            panY = newCenterY - contentRect.MidY
        End Sub

    End Class
End Namespace
