Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components
    ''' <summary>
    ''' Segmented geometry solver.
    ''' 
    ''' This layout owns only geometry. It knows nothing about hover, pressed,
    ''' selection animation, drawing, theme roles, input routing, or invalidation.
    ''' 
    ''' The control owns the whole host rect as the content domain:
    ''' - PillR is the host inset by a responsive surface inset
    ''' - Segments tile PillR
    ''' - non selected segments are the content domain
    ''' - IndicatorR is the selected segment rect
    ''' 
    ''' Pixel snap is used as a boundary for cleaner rendering, but it is applied
    ''' after the surface inset and segment derivation. No rendered rect leaves
    ''' this class and gets mutated later.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlLayout

        Friend NotInheritable Class Metrics
            Friend HostR As SKRect = SKRect.Empty
            Friend PillR As SKRect = SKRect.Empty
            Friend Segments() As SKRect = Array.Empty(Of SKRect)()
            Friend IndicatorR As SKRect = SKRect.Empty
            Friend Radius As Single
            Friend InnerRadius As Single
            Friend HeightPx As Single
            Friend HairW As Single
        End Class

        Friend Property InsetXRatio As Single = 0.11F
        Friend Property InsetYRatio As Single = 0.06F
        Friend Property HeightRatioToRow As Single = 1.0952381F
        Friend Property MinHeightDp As Single = 33.833332F
        Friend Property InnerCornerDp As Single = 5.0F

        ''' <summary>
        ''' Example: a 42 px row gives 42 * 1.0952381 = 46 px; at dpi 1.5 the floor is 33.833332 *
        ''' 1.5 = 50.75 px, so 50.75 is returned.
        ''' </summary>
        Friend Function PreferredHeightPx(baseRowHeightPx As Single, dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim h As Single = baseRowHeightPx * HeightRatioToRow
            Dim minHeightPx As Single = MinHeightDp * dpi

            If h < minHeightPx Then h = minHeightPx
            Return h
        End Function

        Friend Function Compute(hostRect As SKRect, itemsCount As Integer, selectedIndex As Integer, dpi As Single) As Metrics
            Dim outMetrics As New Metrics()
            outMetrics.HostR = hostRect

            dpi = PixelSnap.SafeDpi(dpi)
            ' The hairline is never thinner than one pixel.
            outMetrics.HairW = Math.Max(1.0F, 1.0F * dpi)

            ' Degenerate hosts and fewer than two items return metrics with empty PillR, Segments
            ' and IndicatorR.
            If hostRect.IsEmpty OrElse hostRect.Width <= 1.0F OrElse hostRect.Height <= 1.0F Then Return outMetrics
            If itemsCount < 2 Then Return outMetrics

            Dim snapStep As Single = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F).SnapStepPx

            Dim height As Single = Math.Max(1.0F, hostRect.Height)
            outMetrics.HeightPx = height

            ' Disabled state may still draw geometry with alpha, but geometry stays
            ' identical. Disabled never needs a smaller pill.
            Dim shortSide As Single = Math.Max(1.0F, Math.Min(hostRect.Width, hostRect.Height))
            ' Insets scale with the short side. Example: a 300x40 host gives insetX 4.4 and insetY
            ' 2.4.
            Dim insetX As Single = shortSide * InsetXRatio
            Dim insetY As Single = shortSide * InsetYRatio
            ' Each inset is capped at 45% of the size less 2 px, so the pill keeps some width;
            ' hosts under 2 px clamp to zero below.
            Dim maxInsetX As Single = (hostRect.Width - 2.0F) * 0.45F
            Dim maxInsetY As Single = (hostRect.Height - 2.0F) * 0.45F
            If insetX > maxInsetX Then insetX = maxInsetX
            If insetY > maxInsetY Then insetY = maxInsetY
            If insetX < 0.0F Then insetX = 0.0F
            If insetY < 0.0F Then insetY = 0.0F

            Dim pill As SKRect = SKRect.Create(hostRect.Left + insetX, hostRect.Top + insetY,
                                Math.Max(1.0F, hostRect.Width - (insetX * 2.0F)),
                                Math.Max(1.0F, hostRect.Height - (insetY * 2.0F)))

            pill = PixelSnap.SnapRect(pill, snapStep)

            outMetrics.PillR = pill

            Dim pillHeight As Single = outMetrics.PillR.Height
            ' Half the height gives fully rounded ends.
            outMetrics.Radius = pillHeight * 0.5F

            Dim cornerDp As Single = InnerCornerDp
            If cornerDp < 0.0F Then cornerDp = 0.0F
            outMetrics.InnerRadius = Math.Max(0.0F, cornerDp * dpi)

            Dim n As Integer = itemsCount
            ReDim outMetrics.Segments(n - 1)

            ' Example: a 291.2 px pill with 4 items gives 72.8 px per segment.
            Dim segW As Single = outMetrics.PillR.Width / n

            ' Segments is already sized to n but left as empty rects here, and IndicatorR stays
            ' empty.
            If segW <= 0.5F Then Return outMetrics

            For i As Integer = 0 To n - 1
                Dim l As Single = outMetrics.PillR.Left + i * segW
                ' The last segment ends exactly at the pill edge so float rounding leaves no gap.
                Dim r As Single = If(i = n - 1, outMetrics.PillR.Right, l + segW)
                outMetrics.Segments(i) = PixelSnap.SnapRect(New SKRect(l, outMetrics.PillR.Top, r, outMetrics.PillR.Bottom), snapStep)
            Next

            ' Out-of-range indices, including -1, clamp to the first or last segment.
            Dim idx As Integer = Math.Max(0, Math.Min(selectedIndex, n - 1))
            outMetrics.IndicatorR = outMetrics.Segments(idx)

            Return outMetrics
        End Function

    End Class
End Namespace
