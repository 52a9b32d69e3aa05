' Computes where each part of the media footer goes inside a footer rectangle and returns the
' result as a plan of rects. Resolve measures in chrome units (sanitized DPI times a clamped
' chrome scale) and a fitted scale from ResolveScale. It then places parts by moving two
' boundaries inward: the icon chip from the left, then the menu button and zoom badge from the
' right, and the info line in whatever space is left. How many chrome units wide the footer is
' decides which parts appear. ResolveVisualSurfaceRect separately picks the rect a footer surface
' is painted in.
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaFooterLayoutResolver

        Private Sub New()
            ' Static layout normalizer for DRAVOLIOMediaFooter.
        End Sub

        Friend Shared Function Resolve(footerRect As SKRect, dpi As Single, Optional chromeScale As Single = 1.0F) As DRAVOLIOMediaFooterLayoutPlan
            dpi = PixelSnap.SafeDpi(dpi)
            Dim s As Single = ResolveChromeUnitPx(dpi, chromeScale)
            ' Every zone starts empty, so a zone that is skipped below stays SKRect.Empty and
            ' callers can test for that.
            Dim plan As New DRAVOLIOMediaFooterLayoutPlan With {
                .IconChip = SKRect.Empty,
                .IconGlyph = SKRect.Empty,
                .ZoomBadge = SKRect.Empty,
                .MenuButton = SKRect.Empty,
                .MenuGlyph = SKRect.Empty,
                .MenuSeparator = SKRect.Empty,
                .InfoLine = SKRect.Empty,
                .TitleText = SKRect.Empty,
                .MetadataText = SKRect.Empty
            }
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return plan

            ' The ratio is the footer width in chrome units. For example, at s = 1 a 400px footer
            ' gives 400, which passes the chip (250), menu (300) and zoom (380) thresholds but not
            ' stacked metadata (470).
            Dim ratio As Single = footerRect.Width / s
            Dim scale As Single = ResolveScale(footerRect, dpi, chromeScale)
            ' The padding is 7% of the width, at least 4 units, and capped at 20 scaled units. At
            ' s = 1 and scale 0.78, a 400px footer gets min(15.6, max(4, 28)) = 15.6.
            Dim horizontalPadding As Single = Math.Min(20.0F * s * scale, Math.Max(4.0F * s, footerRect.Width * 0.07F))
            Dim leftBoundary As Single = footerRect.Left + horizontalPadding
            Dim rightBoundary As Single = footerRect.Right - horizontalPadding

            If ratio >= 250.0F Then
                Dim chipSize As Single = Math.Min(34.0F * s * scale, Math.Max(1.0F, footerRect.Height - 8.0F * s))
                If chipSize > 1.0F Then
                    plan.IconChip = PixelSnap.SnapRectHalf(New SKRect(leftBoundary, footerRect.MidY - chipSize / 2.0F, leftBoundary + chipSize, footerRect.MidY + chipSize / 2.0F))
                    Dim glyphInset As Single = Math.Max(3.0F * s, 6.0F * s * scale)
                    plan.IconGlyph = PixelSnap.InsetAll(plan.IconChip, glyphInset)
                    ' The chip claims the left edge, and the info line later starts 12 scaled
                    ' units past it.
                    leftBoundary = plan.IconChip.Right + 12.0F * s * scale
                End If
            End If

            Dim showMenu As Boolean = ratio >= 300.0F
            Dim showZoom As Boolean = ratio >= 380.0F

            If showMenu Then
                Dim menuWidth As Single = Math.Min(54.0F * s * scale, Math.Max(1.0F, footerRect.Width * 0.18F))
                Dim menuHeight As Single = Math.Min(40.0F * s * scale, Math.Max(1.0F, footerRect.Height - 6.0F * s))
                If menuWidth > 1.0F AndAlso menuHeight > 1.0F Then
                    plan.MenuButton = PixelSnap.SnapRectHalf(New SKRect(rightBoundary - menuWidth, footerRect.MidY - menuHeight / 2.0F, rightBoundary, footerRect.MidY + menuHeight / 2.0F))
                    Dim glyphSize As Single = Math.Min(22.0F * s * scale, Math.Max(1.0F, plan.MenuButton.Height * 0.58F))
                    plan.MenuGlyph = PixelSnap.SnapRectHalf(New SKRect(plan.MenuButton.MidX - glyphSize / 2.0F, plan.MenuButton.MidY - glyphSize / 2.0F, plan.MenuButton.MidX + glyphSize / 2.0F, plan.MenuButton.MidY + glyphSize / 2.0F))
                    ' The right boundary moves to the menu's left edge, so the zoom badge and info
                    ' line are placed to its left.
                    rightBoundary = plan.MenuButton.Left
                    ' The separator is a zero-width vertical line on the menu's left edge, inset
                    ' 12 scaled units from the top and bottom.
                    plan.MenuSeparator = New SKRect(rightBoundary, footerRect.Top + 12.0F * s * scale, rightBoundary, footerRect.Bottom - 12.0F * s * scale)
                End If
            End If

            If showZoom Then
                Dim zoomWidth As Single = Math.Min(90.0F * s * scale, Math.Max(1.0F, footerRect.Width * 0.24F))
                Dim zoomHeight As Single = Math.Min(34.0F * s * scale, Math.Max(1.0F, footerRect.Height - 8.0F * s))
                Dim zoomGap As Single = 18.0F * s * scale
                ' The badge is placed only if it still lies right of the left boundary after the
                ' gap; otherwise it stays empty and the right boundary does not move.
                If zoomWidth > 1.0F AndAlso zoomHeight > 1.0F AndAlso rightBoundary - zoomGap - zoomWidth > leftBoundary Then
                    plan.ZoomBadge = PixelSnap.SnapRectHalf(New SKRect(rightBoundary - zoomGap - zoomWidth, footerRect.MidY - zoomHeight / 2.0F, rightBoundary - zoomGap, footerRect.MidY + zoomHeight / 2.0F))
                    rightBoundary = plan.ZoomBadge.Left
                End If
            End If

            Dim infoRight As Single = rightBoundary - 12.0F * s * scale
            ' If 64 units or fewer remain, the info line, title and metadata all stay empty.
            If infoRight <= leftBoundary + 64.0F * s Then Return plan

            Dim infoHeight As Single = Math.Min(38.0F * s * scale, Math.Max(1.0F, footerRect.Height - 6.0F * s))
            plan.InfoLine = PixelSnap.SnapRectHalf(New SKRect(leftBoundary, footerRect.MidY - infoHeight / 2.0F, infoRight, footerRect.MidY + infoHeight / 2.0F))

            Dim hasStackedMetadataWidth As Boolean = ratio >= 470.0F AndAlso plan.InfoLine.Width >= 190.0F * s
            If hasStackedMetadataWidth Then
                ' The title takes 34% of the info line, raised to at least 96 scaled units but
                ' never past 42%. For example, at s = scale = 1 a 300-wide line gets max(96, 102)
                ' = 102, and a 250-wide line gets 96.
                Dim titleWidth As Single = Math.Min(plan.InfoLine.Width * 0.42F, Math.Max(96.0F * s * scale, plan.InfoLine.Width * 0.34F))
                titleWidth = Math.Min(titleWidth, plan.InfoLine.Width)
                Dim titleRight As Single = plan.InfoLine.Left + titleWidth
                plan.TitleText = New SKRect(plan.InfoLine.Left, plan.InfoLine.Top, titleRight, plan.InfoLine.Bottom)
                ' The metadata starts 12 scaled units after the title, clamped to the line's right
                ' edge so its left never passes its right.
                plan.MetadataText = New SKRect(Math.Min(plan.InfoLine.Right, titleRight + 12.0F * s * scale), plan.InfoLine.Top, plan.InfoLine.Right, plan.InfoLine.Bottom)
            Else
                ' In narrower footers the title gets the whole info line and no metadata rect is
                ' produced.
                plan.TitleText = plan.InfoLine
                plan.MetadataText = SKRect.Empty
            End If

            Return plan
        End Function

        Friend Shared Function ResolveVisualSurfaceRect(footerRect As SKRect, previewFrameRect As SKRect, contentRect As SKRect, dpi As Single, Optional chromeScale As Single = 1.0F) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim s As Single = ResolveChromeUnitPx(dpi, chromeScale)
            Dim rect As SKRect = footerRect
            ' The footer rect comes back unchanged when either the footer or the content rect is
            ' one pixel or less on a side.
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return rect
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return rect

            ' The gap is the vertical space between the bottom of the content and the top of the
            ' footer; a gap of half a pixel or less returns the footer as is.
            Dim gap As Single = footerRect.Top - contentRect.Bottom
            If gap <= 0.5F Then Return rect

            Dim merge As Single = Math.Max(0.0F, 0.0F * s)
            If gap > merge Then Return rect
            rect.Top = Math.Max(previewFrameRect.Top, footerRect.Top - gap)
            Return rect
        End Function

        Private Shared Function ResolveScale(footerRect As SKRect, dpi As Single, chromeScale As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim scale As Single = ResolveChromeUnitPx(dpi, chromeScale)
            ' Here "scale" holds the chrome unit. Height is fitted against 72 units, and width
            ' against 560 units with a floor of 0.78.
            Dim heightScale As Single = footerRect.Height / Math.Max(1.0F, 72.0F * scale)
            Dim widthScale As Single = Math.Min(1.0F, Math.Max(0.78F, footerRect.Width / (560.0F * scale)))
            ' For example, at unit 1 a 560×54 footer gives heightScale 0.75 and widthScale 1,
            ' which resolves to 0.75. The final result is never below 0.72 and never above 1.
            Dim resolvedScale As Single = Math.Min(1.0F, Math.Min(heightScale, widthScale))
            If Single.IsNaN(resolvedScale) OrElse Single.IsInfinity(resolvedScale) OrElse resolvedScale <= 0.0F Then resolvedScale = 1.0F
            Return Math.Max(0.72F, resolvedScale)
        End Function

        Private Shared Function ResolveChromeUnitPx(dpi As Single, chromeScale As Single) As Single
            Return PixelSnap.SafeDpi(dpi) * SanitizeChromeScale(chromeScale)
        End Function

        Private Shared Function SanitizeChromeScale(value As Single) As Single
            ' A non-finite or non-positive scale falls back to 1; other values are clamped to
            ' 0.72–1.24, so 2.0 becomes 1.24.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(1.24F, Math.Max(0.72F, value))
        End Function

    End Class

End Namespace
