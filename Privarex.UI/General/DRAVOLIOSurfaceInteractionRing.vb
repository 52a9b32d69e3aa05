Imports Privarex.UI.Architecture
Imports SkiaSharp

Namespace General

    ''' <summary>
    ''' Shared geometry and drawing for interaction overlays (hover, pressed, selected and focus
    ''' fills and rings) and idle rims. All rects are snapped to the same grid so that overlays,
    ''' rims and hit tests agree on a surface's base rect.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceInteractionRing

        Private Const DefaultSnapStepPx As Single = 0.5F
        Private Const DefaultOuterPadDip As Single = 0.0F
        Private Const DefaultRingInsetDip As Single = 0.0F
        Private Const DefaultRingWidthDip As Single = 1.0F
        Private Const DefaultMinRingWidthPx As Single = 1.0F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Pixel metrics for one DPI scale. A structure, so copies are independent.
        ''' </summary>
        Friend Structure Metrics
            ''' <summary>The grid that base rects and edges snap to.</summary>
            Friend SnapStepPx As Single
            ''' <summary>How far the base rect lies inside the given bounds.</summary>
            Friend OuterPadPx As Single
            ''' <summary>Stroke width of the interaction ring.</summary>
            Friend RingWidthPx As Single
            ''' <summary>Distance from the base rect edge to the centre line of the ring stroke.</summary>
            Friend RingPathInsetPx As Single
        End Structure

        ''' <summary>
        ''' Resolves the metrics for dpi. Each override below zero (or not finite) takes its default:
        ''' outer pad 0 dip, ring inset 0 dip, ring width 1 dip and a minimum ring width of 1 px.
        ''' </summary>
        Friend Shared Function GetMetrics(dpi As Single,
                                          Optional outerPadDip As Single = -1.0F,
                                          Optional ringInsetDip As Single = -1.0F,
                                          Optional ringWidthDip As Single = -1.0F,
                                          Optional minRingWidthPx As Single = -1.0F) As Metrics
            dpi = PixelSnap.SafeDpi(dpi)

            Dim padDip = OrDefault(outerPadDip, DefaultOuterPadDip)
            Dim insetDip = OrDefault(ringInsetDip, DefaultRingInsetDip)
            Dim widthDip = OrDefault(ringWidthDip, DefaultRingWidthDip)
            Dim minWidthPx = OrDefault(minRingWidthPx, DefaultMinRingWidthPx)

            Dim m As New Metrics()
            m.SnapStepPx = DefaultSnapStepPx
            m.OuterPadPx = PixelSnap.Snap(padDip * dpi, m.SnapStepPx)
            m.RingWidthPx = Math.Max(minWidthPx, widthDip * dpi)
            m.RingPathInsetPx = PixelSnap.PathInset(insetDip * dpi, m.RingWidthPx)
            Return m
        End Function

        ''' <summary>
        ''' Insets r by the outer pad and snaps its edges to the grid. A rect with no area left
        ''' gives SKRect.Empty.
        ''' </summary>
        Friend Shared Function SnapBaseRect(r As SKRect, m As Metrics) As SKRect
            Dim snapped = PixelSnap.SnapRect(PixelSnap.InsetAll(r, m.OuterPadPx), m.SnapStepPx)
            If Not (snapped.Width > 0.0F AndAlso snapped.Height > 0.0F) Then Return SKRect.Empty
            Return snapped
        End Function

        ''' <summary>
        ''' Draws the overlay with the interaction radius that the contract resolves for the base rect.
        ''' </summary>
        Friend Shared Sub DrawOverlay(canvas As SKCanvas,
                                      r As SKRect,
                                      contract As DRAVOLIOResolvedComponentContract,
                                      spec As DRAVOLIOVisualInteractionOverlaySpec,
                                      dpi As Single,
                                      Optional outerPadDip As Single = -1.0F,
                                      Optional ringInsetDip As Single = -1.0F,
                                      Optional ringWidthDip As Single = -1.0F,
                                      Optional minRingWidthPx As Single = -1.0F)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If canvas Is Nothing OrElse Not (spec.FillEnabled OrElse spec.RingEnabled) Then Return

            Dim m = GetMetrics(dpi, outerPadDip, ringInsetDip, ringWidthDip, minRingWidthPx)
            Dim baseR = SnapBaseRect(r, m)
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            Dim radiusPx = DRAVOLIORadiusResolver.ResolveInteractionPx(contract, baseR, PixelSnap.SafeDpi(dpi))
            DrawCore(canvas, baseR, radiusPx, m, spec, spec.Shape)
        End Sub

        ''' <summary>
        ''' Draws the overlay on the snapped base rect of r with the given radius: the fill first
        ''' (inset by ExtraFillInsetPx, in the spec's blend mode), then the ring (inset by the ring
        ''' path inset plus ExtraRingInsetPx). Disabled or transparent channels are skipped.
        ''' </summary>
        Friend Shared Sub DrawOverlay(canvas As SKCanvas,
                                      r As SKRect,
                                      radiusPx As Single,
                                      spec As DRAVOLIOVisualInteractionOverlaySpec,
                                      dpi As Single,
                                      Optional outerPadDip As Single = -1.0F,
                                      Optional ringInsetDip As Single = -1.0F,
                                      Optional ringWidthDip As Single = -1.0F,
                                      Optional minRingWidthPx As Single = -1.0F)
            If canvas Is Nothing OrElse Not (spec.FillEnabled OrElse spec.RingEnabled) Then Return

            Dim m = GetMetrics(dpi, outerPadDip, ringInsetDip, ringWidthDip, minRingWidthPx)
            Dim baseR = SnapBaseRect(r, m)
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            DrawCore(canvas, baseR, radiusPx, m, spec, spec.Shape)
        End Sub

        ''' <summary>
        ''' Draws the overlay of one segment in a row of segmentCount: the row's two ends keep the
        ''' full radius, and corners that face a neighbour get max(radius * 0.22, 1.25). A single
        ''' segment is fully rounded. baseR is used as given (already snapped by the caller).
        ''' </summary>
        Friend Shared Sub DrawSegmentOverlay(canvas As SKCanvas,
                                             baseR As SKRect,
                                             radiusPx As Single,
                                             m As Metrics,
                                             spec As DRAVOLIOVisualInteractionOverlaySpec,
                                             segmentIndex As Integer,
                                             segmentCount As Integer)
            If canvas Is Nothing OrElse Not (spec.FillEnabled OrElse spec.RingEnabled) Then Return
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            Dim shape As DRAVOLIOVisualInteractionOverlayShape
            If segmentCount <= 1 Then
                shape = DRAVOLIOVisualInteractionOverlayShape.Closed
            ElseIf segmentIndex <= 0 Then
                shape = DRAVOLIOVisualInteractionOverlayShape.SegmentLeft
            ElseIf segmentIndex >= segmentCount - 1 Then
                shape = DRAVOLIOVisualInteractionOverlayShape.SegmentRight
            Else
                shape = DRAVOLIOVisualInteractionOverlayShape.SegmentMiddle
            End If

            DrawCore(canvas, baseR, radiusPx, m, spec, shape)
        End Sub

        ''' <summary>
        ''' Strokes a rim of widthPx whose outer edge lies insetPx inside r, in color with the given
        ''' alpha. Nothing is drawn for alpha 0, a width of 0 or less, or a rect of 1 px or less.
        ''' </summary>
        Friend Shared Sub DrawIdleRim(canvas As SKCanvas,
                                      r As SKRect,
                                      radiusPx As Single,
                                      color As SKColor,
                                      alpha As Byte,
                                      widthPx As Single,
                                      dpi As Single,
                                      insetPx As Single,
                                      shape As DRAVOLIOVisualInteractionOverlayShape)
            If canvas Is Nothing OrElse alpha = 0 Then Return
            If Single.IsNaN(widthPx) OrElse Single.IsInfinity(widthPx) OrElse widthPx <= 0.0F Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim pathInset = PixelSnap.PathInset(insetPx, widthPx)
            Dim rimR = PixelSnap.InsetAll(r, pathInset)
            If rimR.Width <= 0.0F OrElse rimR.Height <= 0.0F Then Return

            Dim rimRadius = CornerRadii.ResolveInsetRadiusPx(radiusPx, pathInset)
            Using path = BuildShapePath(rimR, rimRadius, shape, True),
                  paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = widthPx, .Color = color.WithAlpha(alpha)}
                canvas.DrawPath(path, paint)
            End Using
        End Sub

        Private Shared Sub DrawCore(canvas As SKCanvas,
                                    baseR As SKRect,
                                    radiusPx As Single,
                                    m As Metrics,
                                    spec As DRAVOLIOVisualInteractionOverlaySpec,
                                    shape As DRAVOLIOVisualInteractionOverlayShape)
            Dim radius = PixelSnap.SafeRadius(radiusPx)

            If spec.FillEnabled AndAlso spec.Fill.Alpha > 0 Then
                Dim fillInset = Math.Max(0.0F, PixelSnap.SafeRadius(spec.ExtraFillInsetPx))
                Dim fillR = PixelSnap.InsetAll(baseR, fillInset)
                If fillR.Width > 0.0F AndAlso fillR.Height > 0.0F Then
                    Using path = BuildShapePath(fillR, CornerRadii.ResolveInsetRadiusPx(radius, fillInset), shape, False),
                          paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = spec.Fill, .BlendMode = spec.FillBlendMode}
                        canvas.DrawPath(path, paint)
                    End Using
                End If
            End If

            If spec.RingEnabled AndAlso spec.Ring.Alpha > 0 AndAlso m.RingWidthPx > 0.0F Then
                Dim ringInset = m.RingPathInsetPx + PixelSnap.SafeRadius(spec.ExtraRingInsetPx)
                Dim ringR = PixelSnap.InsetAll(baseR, ringInset)
                If ringR.Width > 0.0F AndAlso ringR.Height > 0.0F Then
                    Using path = BuildShapePath(ringR, CornerRadii.ResolveInsetRadiusPx(radius, ringInset), shape, True),
                          paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = m.RingWidthPx, .Color = spec.Ring}
                        canvas.DrawPath(path, paint)
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' The outline of a shape. Closed and the segment shapes are closed round rects (segments
        ''' keep the full radius only on their outer side). The open shapes square the corners on
        ''' their open side; as a stroke outline they also leave that side out.
        ''' </summary>
        Private Shared Function BuildShapePath(r As SKRect,
                                               radius As Single,
                                               shape As DRAVOLIOVisualInteractionOverlayShape,
                                               forStroke As Boolean) As SKPath
            Dim rad = Math.Min(PixelSnap.SafeRadius(radius), Math.Min(r.Width, r.Height) * 0.5F)
            Dim inner = Math.Min(rad, Math.Max(rad * 0.22F, 1.25F))
            Dim tl = rad, tr = rad, br = rad, bl = rad

            Select Case shape
                Case DRAVOLIOVisualInteractionOverlayShape.SegmentLeft
                    tr = inner : br = inner
                Case DRAVOLIOVisualInteractionOverlayShape.SegmentRight
                    tl = inner : bl = inner
                Case DRAVOLIOVisualInteractionOverlayShape.SegmentMiddle
                    tl = inner : tr = inner : br = inner : bl = inner
                Case DRAVOLIOVisualInteractionOverlayShape.OpenTop
                    tl = 0.0F : tr = 0.0F
                Case DRAVOLIOVisualInteractionOverlayShape.OpenBottom
                    bl = 0.0F : br = 0.0F
                Case DRAVOLIOVisualInteractionOverlayShape.OpenSides
                    tl = 0.0F : tr = 0.0F : br = 0.0F : bl = 0.0F
            End Select

            Dim path As New SKPath()
            If Not forStroke OrElse Not IsOpen(shape) Then
                Using rr As New SKRoundRect()
                    rr.SetRectRadii(r, New SKPoint() {New SKPoint(tl, tl), New SKPoint(tr, tr), New SKPoint(br, br), New SKPoint(bl, bl)})
                    path.AddRoundRect(rr)
                End Using
                Return path
            End If

            Select Case shape
                Case DRAVOLIOVisualInteractionOverlayShape.OpenSides
                    path.MoveTo(r.Left, r.Top)
                    path.LineTo(r.Right, r.Top)
                    path.MoveTo(r.Left, r.Bottom)
                    path.LineTo(r.Right, r.Bottom)
                Case DRAVOLIOVisualInteractionOverlayShape.OpenTop
                    ' Left side down, bottom edge with its rounded corners, right side up.
                    path.MoveTo(r.Left, r.Top)
                    path.LineTo(r.Left, r.Bottom - bl)
                    path.ArcTo(New SKRect(r.Left, r.Bottom - 2 * bl, r.Left + 2 * bl, r.Bottom), 180.0F, -90.0F, False)
                    path.LineTo(r.Right - br, r.Bottom)
                    path.ArcTo(New SKRect(r.Right - 2 * br, r.Bottom - 2 * br, r.Right, r.Bottom), 90.0F, -90.0F, False)
                    path.LineTo(r.Right, r.Top)
                Case Else
                    ' OpenBottom: left side up, top edge with its rounded corners, right side down.
                    path.MoveTo(r.Left, r.Bottom)
                    path.LineTo(r.Left, r.Top + tl)
                    path.ArcTo(New SKRect(r.Left, r.Top, r.Left + 2 * tl, r.Top + 2 * tl), 180.0F, 90.0F, False)
                    path.LineTo(r.Right - tr, r.Top)
                    path.ArcTo(New SKRect(r.Right - 2 * tr, r.Top, r.Right, r.Top + 2 * tr), 270.0F, 90.0F, False)
                    path.LineTo(r.Right, r.Bottom)
            End Select
            Return path
        End Function

        Private Shared Function IsOpen(shape As DRAVOLIOVisualInteractionOverlayShape) As Boolean
            Return shape = DRAVOLIOVisualInteractionOverlayShape.OpenSides OrElse
                   shape = DRAVOLIOVisualInteractionOverlayShape.OpenTop OrElse
                   shape = DRAVOLIOVisualInteractionOverlayShape.OpenBottom
        End Function

        Private Shared Function OrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return fallback
            Return value
        End Function

    End Class

End Namespace
