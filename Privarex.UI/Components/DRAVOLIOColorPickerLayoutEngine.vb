' Computes every pixel rectangle of the circular color picker from its bounds and an effective
' scale, returning a Layout that the controller reads for hit testing. The theme overload resolves
' a responsive profile against ResponsiveThresholds, folds its content scale into the dpi and
' delegates to the pixel overload. That overload starts from an all-empty Layout with IsValid
' False and returns early whenever a size gate fails, so callers check IsValid before using any
' rect. Otherwise it sizes the hue wheel and insets the saturation/brightness area inside it. It
' then places two slot arcs on a shared circle beyond the wheel, optionally adds the apply toggle
' and its label, and wraps everything in content and surface rects.
Imports Privarex.UI.Layout
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOColorPickerLayoutEngine

    Friend Shared ReadOnly ResponsiveThresholds As New DRAVOLIOResponsiveLayoutThresholds(
         300.0F,
         334.0F,
         280.0F,
         300.0F,
         230.0F,
         230.0F,
         170.0F,
         170.0F)

    Friend Structure Layout
        Friend Bounds As SKRect
        Friend SurfaceRect As SKRect
        Friend ContentRect As SKRect
        Friend PreviewRect As SKRect
        Friend PreviewPrimaryRect As SKRect
        Friend PreviewSecondaryRect As SKRect
        Friend SVRect As SKRect
        Friend HueRect As SKRect
        Friend AlphaRect As SKRect
        Friend ApplyColorRect As SKRect
        Friend ApplyLabelRect As SKRect
        Friend SlotsRect As SKRect
        Friend PrimarySlotRect As SKRect
        Friend SecondarySlotRect As SKRect
        Friend PrimaryArcOvalRect As SKRect
        Friend SecondaryArcOvalRect As SKRect
        Friend IsCompact As Boolean
        Friend IsValid As Boolean
    End Structure

    Friend Function Compute(ctx As DRAVOLIOThemeContext,
                            pixelBounds As SKRect,
                            sizeIntent As DRAVOLIOSize,
                            showApplyColorOption As Boolean) As Layout
        Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(
            ctx,
            pixelBounds,
            sizeIntent,
            ResponsiveThresholds)

        ' Content scale is kept within 0.62–1.24 and capped at 0.7 in collapsed mode; e.g.
        ' DpiScale 2 with ContentScale 1.5 gives an effective dpi of 2 × 1.24 = 2.48.
        Dim contentScale = Clamp(profile.ContentScale, 0.62F, 1.24F)
        If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            contentScale = Math.Min(contentScale, 0.7F)
        End If
        Dim dpi = PixelSnap.SafeDpi(profile.DpiScale * contentScale)

        Return Compute(pixelBounds, dpi, showApplyColorOption)
    End Function

    Friend Function Compute(pixelBounds As SKRect, dpi As Single, showApplyColorOption As Boolean) As Layout
        dpi = PixelSnap.SafeDpi(dpi)

        Dim out As New Layout()
        out.Bounds = pixelBounds
        out.SurfaceRect = pixelBounds
        out.ContentRect = SKRect.Empty
        out.PreviewRect = SKRect.Empty
        out.PreviewPrimaryRect = SKRect.Empty
        out.PreviewSecondaryRect = SKRect.Empty
        out.SVRect = SKRect.Empty
        out.HueRect = SKRect.Empty
        out.AlphaRect = SKRect.Empty
        out.ApplyColorRect = SKRect.Empty
        out.ApplyLabelRect = SKRect.Empty
        out.SlotsRect = SKRect.Empty
        out.PrimarySlotRect = SKRect.Empty
        out.SecondarySlotRect = SKRect.Empty
        out.PrimaryArcOvalRect = SKRect.Empty
        out.SecondaryArcOvalRect = SKRect.Empty
        out.IsValid = False
        out.IsCompact = False

        ' Absolute pixel minimums, independent of dpi; below them the layout stays invalid and
        ' HitTest finds nothing.
        If pixelBounds.Width < 150.0F OrElse pixelBounds.Height < 196.0F Then
            Return out
        End If

        Dim availableW = pixelBounds.Width
        ' Compact mode lowers the maximum content width, the wheel sizes and the slot band; at dpi
        ' 1 a 400×500 box is not compact, but 400×340 is.
        Dim isCompact = pixelBounds.Height < (350.0F * dpi) OrElse availableW < (250.0F * dpi)
        out.IsCompact = isCompact

        Dim outerPad = Clamp(12.0F * dpi, 9.0F, 15.0F)
        Dim maxContentW = If(isCompact, 268.0F * dpi, 304.0F * dpi)
        ' Worked example at dpi 1 with 400×500 bounds at the origin: outerPad 12, contentW =
        ' min(376, 304) = 304, availableH = 476.
        Dim contentW = Math.Min(availableW - outerPad * 2.0F, maxContentW)
        If contentW < 136.0F Then Return out

        Dim contentLeft = pixelBounds.MidX - contentW / 2.0F
        Dim contentRight = pixelBounds.MidX + contentW / 2.0F
        Dim contentTop = pixelBounds.Top + outerPad
        Dim availableH = pixelBounds.Bottom - outerPad - contentTop
        If availableH < 174.0F Then Return out

        Dim reservedH = 108.0F * dpi
        Dim wheelDiameterMax = contentW - 18.0F * dpi
        Dim wheelDiameterByHeight = availableH - reservedH
        Dim wheelDiameterMin = If(isCompact, 176.0F * dpi, 208.0F * dpi)
        Dim wheelDiameterTarget = If(isCompact, 228.0F * dpi, 258.0F * dpi)
        ' The wheel is limited by width (contentW minus 18·dpi) and by the height left after
        ' reserving 108·dpi, then held between the compact or regular minimum and target. In the
        ' example min(286, 368) = 286 is cut to the 258 target.
        Dim wheelDiameter = Clamp(Math.Min(wheelDiameterMax, wheelDiameterByHeight), wheelDiameterMin, wheelDiameterTarget)
        If wheelDiameter < wheelDiameterMin Then Return out

        Dim shellMargin = 10.0F * dpi
        Dim topSlotH = If(isCompact, 30.0F * dpi, 33.0F * dpi)
        Dim slotR = wheelDiameter / 2.0F + topSlotH
        Dim applyReserve = If(showApplyColorOption, 26.0F * dpi, 0.0F)
        ' Space below the wheel holds the slot band, part of the shell margin and the larger of
        ' the apply reserve and 33.12·dpi. hostTop then centers wheel plus band vertically: 33 +
        ' 3.5 + 33.12 = 69.62, host 327.62, hostTop = 12 + 74.19 = 86.19.
        Dim hostBreathingBottom = topSlotH + (shellMargin * 0.35F) + Math.Max(applyReserve, 46.0F * dpi * 0.72F)
        Dim hostHeight = wheelDiameter + hostBreathingBottom
        Dim hostTop = contentTop + Math.Max(0.0F, (availableH - hostHeight) / 2.0F)

        Dim cx = pixelBounds.MidX
        Dim centerY = hostTop + wheelDiameter / 2.0F

        Dim hueRectRaw As New SKRect(cx - wheelDiameter / 2.0F, hostTop, cx + wheelDiameter / 2.0F, hostTop + wheelDiameter)
        out.HueRect = PixelSnap.SnapRectHalf(hueRectRaw)

        Dim hueRingStroke = 24.0F * dpi
        Dim hueToSvGap = 4.0F * dpi
        ' The saturation/brightness area sits inside the ring stroke plus gap on every side, so a
        ' 258 px wheel leaves 258 − 56 = 202 px, which the controller's ring and disc tests depend
        ' on.
        Dim svInset = hueRingStroke + hueToSvGap
        Dim svRectRaw As New SKRect(out.HueRect.Left + svInset, out.HueRect.Top + svInset, out.HueRect.Right - svInset, out.HueRect.Bottom - svInset)
        out.SVRect = PixelSnap.SnapRectHalf(svRectRaw)

        ' Slot arcs lie on a circle topSlotH beyond the wheel radius (129 + 33 = 162 in the
        ' example), and both arcs share one oval rect.
        Dim topSlotR = slotR
        Dim topSlotCenterY = centerY
        Dim sharedArc As New SKRect(cx - topSlotR, topSlotCenterY - topSlotR, cx + topSlotR, topSlotCenterY + topSlotR)
        out.PrimaryArcOvalRect = PixelSnap.SnapRectHalf(sharedArc)
        out.SecondaryArcOvalRect = out.PrimaryArcOvalRect

        Dim slotHitPad = Math.Max(6.0F * dpi, shellMargin * 0.7F)
        ' Angles are degrees clockwise from the right because y grows downward: primary spans
        ' 104°–147° (lower left) and secondary spans 33°–76° (lower right). slotHitPad works out
        ' to 7·dpi, since shellMargin is 10·dpi.
        out.PrimarySlotRect = ComputeArcHitRect(cx, topSlotCenterY, topSlotR, 104.0F, 43.0F, shellMargin, slotHitPad)
        out.SecondarySlotRect = ComputeArcHitRect(cx, topSlotCenterY, topSlotR, 33.0F, 43.0F, shellMargin, slotHitPad)

        If showApplyColorOption Then
            Dim applyW = 56.0F * dpi
            Dim applyToSlotGap = shellMargin * 0.18F
            ' The toggle is centered horizontally on a point just above the bottom of the slot
            ' circle; its label sits 5·dpi below and spans the content width.
            Dim applyY = topSlotCenterY + topSlotR - applyToSlotGap - applyReserve / 2.0F
            out.ApplyColorRect = PixelSnap.SnapRectHalf(New SKRect(cx - applyW / 2.0F, applyY, cx + applyW / 2.0F, applyY + applyReserve))

            Dim applyLabelH = 18.0F * dpi
            out.ApplyLabelRect = PixelSnap.SnapRectHalf(New SKRect(contentLeft, out.ApplyColorRect.Bottom + 5.0F * dpi, contentRight, out.ApplyColorRect.Bottom + 5.0F * dpi + applyLabelH))
        End If

        ' The content ends at the lower of the two slot hit rects, or at the apply label when it
        ' is shown.
        Dim contentBottom = Math.Max(Math.Max(out.PrimarySlotRect.Bottom, out.SecondarySlotRect.Bottom), If(out.ApplyLabelRect.IsEmpty, 0.0F, out.ApplyLabelRect.Bottom))
        out.ContentRect = PixelSnap.SnapRectHalf(New SKRect(contentLeft, hostTop, contentRight, contentBottom))
        out.SlotsRect = PixelSnap.SnapRectHalf(New SKRect(contentLeft, out.HueRect.Bottom, contentRight, contentBottom))

        Dim shellPadX = If(isCompact, 8.0F * dpi, 9.0F * dpi)
        Dim shellPadY = If(isCompact, 9.0F * dpi, 10.0F * dpi)
        ' The surface adds shell padding around the content but is clipped to the original bounds.
        out.SurfaceRect = PixelSnap.SnapRectHalf(New SKRect(Math.Max(pixelBounds.Left, out.ContentRect.Left - shellPadX),
                                                            Math.Max(pixelBounds.Top, out.ContentRect.Top - shellPadY),
                                                            Math.Min(pixelBounds.Right, out.ContentRect.Right + shellPadX),
                                                            Math.Min(pixelBounds.Bottom, out.ContentRect.Bottom + shellPadY)))

        out.IsValid = True
        Return out
    End Function

    ''' <summary>
    ''' Takes the bounding box of nine points spaced evenly along the arc, both ends included, and
    ''' grows it by half the stroke plus pad.
    ''' </summary>
    Private Shared Function ComputeArcHitRect(centerX As Single, centerY As Single, radius As Single, startAngle As Single, sweepAngle As Single, stroke As Single, pad As Single) As SKRect
        Dim left = Single.PositiveInfinity
        Dim top = Single.PositiveInfinity
        Dim right = Single.NegativeInfinity
        Dim bottom = Single.NegativeInfinity
        For i = 0 To 8
            Dim t = i / 8.0F
            Dim angle = (startAngle + sweepAngle * t) * CSng(Math.PI / 180.0R)
            Dim x = centerX + CSng(Math.Cos(angle)) * radius
            Dim y = centerY + CSng(Math.Sin(angle)) * radius
            left = Math.Min(left, x)
            top = Math.Min(top, y)
            right = Math.Max(right, x)
            bottom = Math.Max(bottom, y)
        Next

        Dim strokeHalf = stroke * 0.5F
        Dim expand = strokeHalf + pad
        Return PixelSnap.SnapRectHalf(New SKRect(left - expand, top - expand,
                                                 right + expand, bottom + expand))
    End Function

    Private Shared Function Clamp(v As Single, minValue As Single, maxValue As Single) As Single
        If v < minValue Then Return minValue
        If v > maxValue Then Return maxValue
        Return v
    End Function

End Class
End Namespace
