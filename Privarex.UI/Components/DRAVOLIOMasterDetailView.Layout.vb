' Splits the content area into master and detail pane rectangles and hit-tests item rows.
' ResolvePaneRects reserves header and footer bands from the layout plan. It then stacks master
' above detail or places them side by side, with the master on the right in right-to-left layouts,
' and pixel-snaps every rect. _masterRect drives wheel handling and _detailRect bounds hosted
' detail placement.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Private Sub ResolvePaneRects(content As SKRect, dpi As Single, plan As DRAVOLIOMasterDetailViewLayoutPlan, isRtl As Boolean)
            ' Without a plan, one is built from an empty logical size and the view's SizeIntent.
            Dim resolvedPlan As DRAVOLIOMasterDetailViewLayoutPlan = If(plan, DRAVOLIOMasterDetailViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, SizeIntent, DRAVOLIOMasterDetailViewLayoutPlan.Thresholds)))
            ' Header and footer gaps apply only when that band has height.
            Dim bodyTop As Single = content.Top + resolvedPlan.HeaderHeightPx + (If(resolvedPlan.HeaderHeightPx > 0, resolvedPlan.HeaderGapPx, 0))
            Dim bodyBottom As Single = content.Bottom - resolvedPlan.FooterHeightPx - (If(resolvedPlan.FooterHeightPx > 0, resolvedPlan.FooterGapPx, 0))
            Dim bodyRect As SKRect = New SKRect(content.Left, bodyTop, content.Right, Math.Max(bodyTop, bodyBottom))
            Dim gap As Single = resolvedPlan.PaneGapPx
            ' A body 1 px or less in either direction leaves both panes empty.
            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then
                _masterRect = SKRect.Empty
                _detailRect = SKRect.Empty
                Return
            End If
            If resolvedPlan.IsStacked Then
                ' Example at dpi 1: body 400 high, rows 40, padding 8, row gap 4, 7 rows, pane gap
                ' 12. Preferred is 16 + 280 + 24 = 320. That is held to half the body (200),
                ' raised to at least 36% (144), then capped at max(56, 42% = 168), giving 168.
                ' Detail keeps 400 - 168 - 12 = 220.
                Dim preferredMasterHeight As Single = resolvedPlan.PanePaddingPx * 2.0F + resolvedPlan.MaxVisibleItems * resolvedPlan.ItemHeightPx + Math.Max(0, resolvedPlan.MaxVisibleItems - 1) * resolvedPlan.ItemGapPx
                Dim masterHeight As Single = Math.Min(Math.Max(bodyRect.Height * 0.36F, Math.Min(bodyRect.Height * 0.5F, preferredMasterHeight)), Math.Max(resolvedPlan.ItemHeightPx + resolvedPlan.PanePaddingPx * 2.0F, bodyRect.Height * 0.42F))
                ' If the detail pane would be shorter than 48 dip or two detail lines, master
                ' shrinks to leave detail that height, keeping at least one padded row.
                If bodyRect.Height - masterHeight - gap < Math.Max(48.0F * dpi, resolvedPlan.DetailLineHeightPx * 2.0F) Then
                    masterHeight = Math.Min(masterHeight, Math.Max(resolvedPlan.ItemHeightPx + resolvedPlan.PanePaddingPx * 2.0F, bodyRect.Height - gap - Math.Max(48.0F * dpi, resolvedPlan.DetailLineHeightPx * 2.0F)))
                End If
                ' This last cap always leaves 48 dip for the detail pane, even if that pushes the
                ' master below one padded row.
                masterHeight = Math.Min(masterHeight, Math.Max(0, bodyRect.Height - gap - 48.0F * dpi))
                _masterRect = General.PixelSnap.SnapRect(New SKRect(bodyRect.Left, bodyRect.Top, bodyRect.Right, bodyRect.Top + masterHeight), dpi)
                _detailRect = General.PixelSnap.SnapRect(New SKRect(bodyRect.Left, _masterRect.Bottom + gap, bodyRect.Right, bodyRect.Bottom), dpi)
            Else
                ' The max ratio wins over the min width. Example: body 1000 with min 240, ratio
                ' 0.32 and max 0.45 gives 320. Body 400 gives max(240, 128) = 240, which is then
                ' capped to 180.
                Dim masterWidth As Single = Math.Max(resolvedPlan.MasterMinWidthPx, bodyRect.Width * resolvedPlan.MasterWidthRatio)
                masterWidth = Math.Min(masterWidth, bodyRect.Width * resolvedPlan.MasterMaxRatio)
                If isRtl Then
                    _masterRect = General.PixelSnap.SnapRect(New SKRect(bodyRect.Right - masterWidth, bodyRect.Top, bodyRect.Right, bodyRect.Bottom), dpi)
                    _detailRect = General.PixelSnap.SnapRect(New SKRect(bodyRect.Left, bodyRect.Top, _masterRect.Left - gap, bodyRect.Bottom), dpi)
                Else
                    _masterRect = General.PixelSnap.SnapRect(New SKRect(bodyRect.Left, bodyRect.Top, bodyRect.Left + masterWidth, bodyRect.Bottom), dpi)
                    _detailRect = General.PixelSnap.SnapRect(New SKRect(_masterRect.Right + gap, bodyRect.Top, bodyRect.Right, bodyRect.Bottom), dpi)
                End If
            End If
        End Sub

        Private Overloads Function HitTest(point As SKPoint) As MasterDetailItemHit
            For Each hit As MasterDetailItemHit In _hits
                ' The first rect in list order that contains the point wins.
                If hit.Rect.Contains(point.X, point.Y) Then Return hit
            Next
            Return Nothing
        End Function

        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            ' Moves every edge inward by amount; a negative amount grows the rect.
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

    End Class

End Namespace
