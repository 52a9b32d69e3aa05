' Places the title and the command lane inside a pinned toolbar band, and sizes and centres a
' floating toolbar over the stage. All lengths are chrome units, meaning the sanitized dpi times a
' chrome scale clamped to 0.72..1.24. The container resolver calls ResolveFloatingToolbarRect. The
' title rectangle feeds ResolveCommandLane, which takes the width the title leaves, on the side
' opposite the title, with the title on the right when isRtl is set.
Imports System.Math
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaToolbarLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A title appears only on a band taller than 62 units and wider than 520 units. Its width
        ''' is 20% of the width left after the side insets, capped at 188 units and never below 72.
        ''' With a unit of 1 and a 900-wide band, the insets of 28 leave 844, and the width is
        ''' 168.8.
        ''' </summary>
        Friend Shared Function ResolveTitleRect(toolbarRect As SKRect, dpi As Single, isRtl As Boolean, Optional chromeScale As Single = 1.0F) As SKRect
            If toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = toolbarRect.Width / chromeUnitPx
            Dim heightScaleUnits = toolbarRect.Height / chromeUnitPx
            If heightScaleUnits <= 62.0F OrElse widthScaleUnits <= 520.0F Then Return SKRect.Empty

            Dim sideInsetPx = ResolvePinnedSideInsetPx(toolbarRect, dpi, chromeScale)
            Dim availableWidthPx = Max(0.0F, toolbarRect.Width - sideInsetPx * 2.0F)
            If availableWidthPx <= 72.0F * chromeUnitPx Then Return SKRect.Empty

            ' The 24% bound is never smaller than the 20% bound, so the floor of 72 units and the
            ' available width are the limits that actually bind.
            Dim widthPx = Min(availableWidthPx * 0.2F, 188.0F * chromeUnitPx)
            Dim twentyFourUnmodifiedPx = availableWidthPx * 0.24F
            widthPx = Min(widthPx, twentyFourUnmodifiedPx)
            widthPx = Max(72.0F * chromeUnitPx, widthPx)
            widthPx = Min(widthPx, availableWidthPx)
            ' Each inset is 29 units, but no more than half of the band left around a title 24
            ' units tall. A band 70 units tall gets insets of 23, leaving the title exactly 24.
            Dim topInsetPx = ResolveTitleVerticalInsetPx(toolbarRect, dpi, chromeScale, True)
            Dim bottomInsetPx = ResolveTitleVerticalInsetPx(toolbarRect, dpi, chromeScale, False)
            If toolbarRect.Height - topInsetPx - bottomInsetPx <= 1.0F Then Return SKRect.Empty

            If isRtl Then
                Return New SKRect(toolbarRect.Right - sideInsetPx - widthPx, toolbarRect.Top + topInsetPx, toolbarRect.Right - sideInsetPx, toolbarRect.Bottom - bottomInsetPx)
            End If

            Return New SKRect(toolbarRect.Left + sideInsetPx, toolbarRect.Top + topInsetPx, toolbarRect.Left + sideInsetPx + widthPx, toolbarRect.Bottom - bottomInsetPx)
        End Function

        ''' <summary>
        ''' A floating toolbar uses a fixed inset of 12 units and ignores the title. A pinned lane
        ''' starts one gap past the title's far edge. It returns Empty when the title and the gap
        ''' leave no width.
        ''' </summary>
        Friend Shared Function ResolveCommandLane(toolbarRect As SKRect, titleRect As SKRect, dpi As Single, isRtl As Boolean, floating As Boolean, Optional chromeScale As Single = 1.0F) As SKRect
            If toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim sideInsetPx = If(floating, 12.0F * chromeUnitPx, ResolvePinnedSideInsetPx(toolbarRect, dpi, chromeScale))
            Dim left = toolbarRect.Left + sideInsetPx
            Dim right = toolbarRect.Right - sideInsetPx
            If Not floating AndAlso titleRect.Width > 1.0F AndAlso titleRect.Height > 1.0F Then
                Dim gap = ResolveGapPx(toolbarRect, dpi, chromeScale)
                If isRtl Then
                    right = titleRect.Left - gap
                Else
                    left = titleRect.Right + gap
                End If
            End If
            If right <= left Then Return SKRect.Empty
            Return New SKRect(left, toolbarRect.Top, right, toolbarRect.Bottom)
        End Function

        ''' <summary>
        ''' Returns Empty for a stage under 92 units tall or for zero actions. Otherwise the bar is
        ''' up to 44 units tall and sits 14 units (or 8% of the width, if smaller) below the stage
        ''' top. It is centred horizontally but pushed back inside the edge insets.
        ''' </summary>
        Friend Shared Function ResolveFloatingToolbarRect(stageRect As SKRect, dpi As Single, actionCount As Integer, Optional groupBreakCount As Integer = 1, Optional chromeScale As Single = 1.0F) As SKRect
            If stageRect.Width <= 1.0F OrElse stageRect.Height <= 1.0F Then Return SKRect.Empty
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            If stageRect.Height / chromeUnitPx < 92.0F Then Return SKRect.Empty
            Dim safeActionCount = Max(0, actionCount)
            If safeActionCount = 0 Then Return SKRect.Empty
            Dim edgeInsetPx = Min(14.0F * chromeUnitPx, Max(0.0F, stageRect.Width * 0.08F))
            Dim heightPx = Min(44.0F * chromeUnitPx, Max(1.0F, stageRect.Height - edgeInsetPx * 2.0F))
            If heightPx <= 1.0F Then Return SKRect.Empty
            Dim safeGroupBreakCount = Max(0, Min(Max(0, safeActionCount - 1), groupBreakCount))
            Dim actionGapCount = Max(0, safeActionCount - 1 - safeGroupBreakCount)
            Dim horizontalPaddingPx = 12.0F * chromeUnitPx
            Dim availableWidthPx = stageRect.Width - edgeInsetPx * 2.0F
            Dim widthPx = Min(640.0F * chromeUnitPx, availableWidthPx)
            ' With a unit of 1, five actions and one break, the content spans 200 + 6 + 9 = 215 at
            ' most and 160 + 3 + 4 = 167 at least. Adding padding of 12 on each side gives widths
            ' of 239 and 191.
            Dim maxFloatingContentWidthPx = safeActionCount * 40.0F * chromeUnitPx + actionGapCount * 2.0F * chromeUnitPx + safeGroupBreakCount * 9.0F * chromeUnitPx
            Dim minFloatingContentWidthPx = safeActionCount * 32.0F * chromeUnitPx + actionGapCount * 1.0F * chromeUnitPx + safeGroupBreakCount * 4.0F * chromeUnitPx
            Dim minFloatingWidthPx = minFloatingContentWidthPx + horizontalPaddingPx * 2.0F
            ' If the available width is below the minimum width for buttons at 32 units each,
            ' there is no floating toolbar, as opposed to a bar that overflows.
            If widthPx < minFloatingWidthPx - 0.5F Then Return SKRect.Empty
            widthPx = Min(widthPx, maxFloatingContentWidthPx + horizontalPaddingPx * 2.0F)
            Dim floatingWidthPx = Max(minFloatingWidthPx, widthPx)
            If floatingWidthPx <= 1.0F Then Return SKRect.Empty
            Dim left = Max(stageRect.MidX - floatingWidthPx / 2.0F, stageRect.Left + edgeInsetPx)
            left = Min(left, stageRect.Right - edgeInsetPx - floatingWidthPx)
            Return PixelSnap.SnapRectHalf(New SKRect(left, stageRect.Top + edgeInsetPx, left + floatingWidthPx, stageRect.Top + edgeInsetPx + heightPx))
        End Function

        ''' <summary>
        ''' Must keep the same thresholds as ResolvePinnedToolbarSideInsetPx in the container
        ''' resolver, which measures the fit against this width.
        ''' </summary>
        Private Shared Function ResolvePinnedSideInsetPx(toolbarRect As SKRect, dpi As Single, chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim widthScaleUnits = toolbarRect.Width / chromeUnitPx
            If widthScaleUnits <= 330.0F Then Return 7.0F * chromeUnitPx
            If widthScaleUnits <= 560.0F Then Return 12.0F * chromeUnitPx
            Return 28.0F * chromeUnitPx
        End Function

        Private Shared Function ResolveGapPx(toolbarRect As SKRect, dpi As Single, chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            ' On a band no wider than 560 units, the gap is 8 × 0.55 = 4.4 units, which is always
            ' above the 3-unit floor.
            If toolbarRect.Width / chromeUnitPx <= 560.0F Then Return Max(3.0F * chromeUnitPx, 8.0F * chromeUnitPx * 0.55F)
            Return 8.0F * chromeUnitPx
        End Function

        Private Shared Function ResolveTitleVerticalInsetPx(toolbarRect As SKRect, dpi As Single, chromeScale As Single, top As Boolean) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim chromeUnitPx = ResolveChromeUnitPx(dpi, chromeScale)
            Dim desiredInsetUnits As Single
            desiredInsetUnits = If(top, 29.0F, 29.0F)
            Dim desiredInsetPx = desiredInsetUnits * chromeUnitPx
            Dim titleHeightPx = 24.0F * chromeUnitPx
            Dim maxInsetPx = Max(0.0F, (toolbarRect.Height - titleHeightPx) * 0.5F)
            Return Min(desiredInsetPx, maxInsetPx)
        End Function

        Private Shared Function ResolveChromeUnitPx(dpi As Single, chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        Private Shared Function SanitizeChromeScale(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Min(1.24F, Max(0.72F, value))
        End Function

    End Class

End Namespace
