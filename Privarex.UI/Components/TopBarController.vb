Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components
    ''' <summary>
    ''' Interaction geometry of a top bar: where the title, logo and drag zone lie, and whether the
    ''' pointer hovers the drag zone. All coordinates are device pixels.
    ''' </summary>
    Friend NotInheritable Class TopBarController

        ''' <summary>
        ''' The drag zone is the bar right of the reserved left strip (the menu button). The title
        ''' keeps the same inset on both sides, so it stays centred on the bar and clear of the
        ''' button; the logo is a square centred in the title area.
        ''' </summary>
        Friend Sub UpdateLayout(item As TopBarItem, barRectPx As SKRect, dpi As Single, leftReservedPx As Single)
            If item Is Nothing Then Return

            Dim scale As Single = If(dpi > 0.0F AndAlso Not Single.IsNaN(dpi) AndAlso Not Single.IsInfinity(dpi), dpi, 1.0F)
            Dim reserved As Single = Math.Max(0.0F, Math.Min(leftReservedPx, barRectPx.Width))
            Dim inset As Single = Math.Max(reserved, 8.0F * scale)

            item.BarRectPx = barRectPx
            item.DragRectPx = New SKRect(barRectPx.Left + reserved, barRectPx.Top, barRectPx.Right, barRectPx.Bottom)

            If barRectPx.Width - inset * 2.0F > 1.0F Then
                item.TitleRectPx = PixelSnap.SnapRectHalf(New SKRect(barRectPx.Left + inset, barRectPx.Top, barRectPx.Right - inset, barRectPx.Bottom))
            Else
                item.TitleRectPx = SKRect.Empty
            End If

            Dim logoSide As Single = Math.Min(barRectPx.Height * 0.6F, item.TitleRectPx.Width)
            If logoSide > 1.0F Then
                Dim midX As Single = item.TitleRectPx.MidX
                Dim midY As Single = barRectPx.MidY
                item.LogoRectPx = PixelSnap.SnapRectHalf(New SKRect(midX - logoSide / 2.0F, midY - logoSide / 2.0F, midX + logoSide / 2.0F, midY + logoSide / 2.0F))
            Else
                item.LogoRectPx = SKRect.Empty
            End If
        End Sub

        ''' <summary>
        ''' A disabled bar never reports drag-zone hover.
        ''' </summary>
        Friend Sub UpdateHover(item As TopBarItem, ptPx As SKPoint)
            If item Is Nothing Then Return
            item.IsHoveringDragZone = item.Enabled AndAlso item.HitTestDragZone(ptPx)
        End Sub

    End Class
End Namespace
