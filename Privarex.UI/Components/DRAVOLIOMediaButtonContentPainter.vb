' Draws the icon and, for full-size tiles, the text label of a media button onto a Skia canvas,
' after the renderer has painted the button surface. Draw picks the compact path, which centers an
' icon only, or the tile path, which places an icon above a label using the layout resolver's
' content profile. When the palette's shadow color is visible, each element is drawn twice: first
' a shadow copy shifted 0.55 DIP down, then the real element over it, so this order must be kept.
' contentOffsetY moves everything down together, which is how the renderer shows a pressed button.
Imports System
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
Friend NotInheritable Class DRAVOLIOMediaButtonContentPainter
    Private Sub New()
    End Sub

    Friend Shared Sub Draw(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           rect As SKRect,
                           button As DRAVOLIOMediaButtonModel,
                           dpi As Single,
                           palette As DRAVOLIOMediaButtonPalette,
                           contentOffsetY As Single)
        ' A Nothing canvas or context makes the call a no-op.
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        If button.Compact Then
            DrawCompactContent(canvas, button, rect, dpi, palette, contentOffsetY)
        Else
            DrawTileContent(canvas, ctx, button, rect, dpi, palette, contentOffsetY)
        End If
    End Sub

    Private Shared Sub DrawCompactContent(canvas As SKCanvas, button As DRAVOLIOMediaButtonModel, rect As SKRect, dpi As Single, palette As DRAVOLIOMediaButtonPalette, contentOffsetY As Single)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        ' The icon is 22 DIP but never taller than 58% of the button. At DPI scale 1 and a height
        ' of 30 px it is min(22, 17.4) = 17.4 px, centered on the rect and shifted by the press
        ' offset.
        Dim iconSize As Single = Math.Min(22.0F * safeDpi, rect.Height * 0.58F)
        Dim iconRect As New SKRect(rect.MidX - iconSize * 0.5F,
                                   rect.MidY - iconSize * 0.5F + contentOffsetY,
                                   rect.MidX + iconSize * 0.5F,
                                   rect.MidY + iconSize * 0.5F + contentOffsetY)
        If palette.IconShadow.Alpha > 0 Then
            DRAVOLIOMediaButtonGlyphPainter.Draw(canvas,
                                            button.GlyphKind,
                                            DRAVOLIOMediaButtonLayoutResolver.OffsetRect(iconRect, 0.0F, 0.55F * safeDpi),
                                            safeDpi,
                                            palette.IconShadow)
        End If

        DRAVOLIOMediaButtonGlyphPainter.Draw(canvas, button.GlyphKind, iconRect, safeDpi, palette.Icon)
    End Sub

    Private Shared Sub DrawTileContent(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, button As DRAVOLIOMediaButtonModel, rect As SKRect, dpi As Single, palette As DRAVOLIOMediaButtonPalette, contentOffsetY As Single)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        ' IconTop, LabelTop and LabelBottom from the profile are used directly as canvas
        ' coordinates, not added to rect.Top. The profile's optical offset and the press offset
        ' are summed, so icon and label move as one block.
        Dim profile As DRAVOLIOMediaButtonContentProfile = DRAVOLIOMediaButtonLayoutResolver.ResolveContentProfile(rect, safeDpi)
        Dim totalOpticalOffset As Single = contentOffsetY + profile.OpticalOffsetY

        Dim iconRect As New SKRect(rect.MidX - profile.IconSize * 0.5F,
                                   profile.IconTop + totalOpticalOffset,
                                   rect.MidX + profile.IconSize * 0.5F,
                                   profile.IconTop + profile.IconSize + totalOpticalOffset)
        If palette.IconShadow.Alpha > 0 Then
            DRAVOLIOMediaButtonGlyphPainter.Draw(canvas,
                                            button.GlyphKind,
                                            DRAVOLIOMediaButtonLayoutResolver.OffsetRect(iconRect, 0.0F, 0.55F * safeDpi),
                                            safeDpi,
                                            palette.IconShadow)
        End If

        DRAVOLIOMediaButtonGlyphPainter.Draw(canvas, button.GlyphKind, iconRect, safeDpi, palette.Icon)

        ' The label spans the button width minus the profile's side inset on each side, between
        ' the profile's label top and bottom.
        Dim labelRect As New SKRect(rect.Left + profile.LabelSideInset,
                                    profile.LabelTop + totalOpticalOffset,
                                    rect.Right - profile.LabelSideInset,
                                    profile.LabelBottom + totalOpticalOffset)
        If palette.LabelShadow.Alpha > 0 Then
            DrawTileLabel(canvas, ctx, button.Text, DRAVOLIOMediaButtonLayoutResolver.OffsetRect(labelRect, 0.0F, 0.55F * safeDpi), safeDpi, palette.LabelShadow, profile.LabelTextSize)
        End If

        DrawTileLabel(canvas, ctx, button.Text, labelRect, safeDpi, palette.Label, profile.LabelTextSize)
    End Sub

    ''' <summary>
    ''' Skips empty text and bounds of 1 px or less in either dimension, and returns without drawing
    ''' when the typography yields no paint.
    ''' </summary>
    Private Shared Sub DrawTileLabel(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, text As String, bounds As SKRect, dpi As Single, color As SKColor, requestedTextSize As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse String.IsNullOrEmpty(text) OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
            Return
        End If

        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Using paint As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, color)
            If paint Is Nothing Then
                Return
            End If

            paint.IsAntialias = True
            paint.SubpixelText = True
            paint.LcdRenderText = True
            paint.TextAlign = SKTextAlign.Center
            paint.FakeBoldText = False
            ' Starts from the profile's size. If the text is too wide it is scaled down
            ' proportionally, but not below 12.2 DIP, so long labels can still overflow. At scale
            ' 1, size 14 with a measured width of 120 in 101 px bounds gives maxWidth 100 and 14 ×
            ' 100 / 120 ≈ 11.7, which is raised to 12.2.
            paint.TextSize = requestedTextSize

            Dim measuredWidth As Single = paint.MeasureText(text)
            Dim maxWidth As Single = Math.Max(1.0F, bounds.Width - 1.0F * safeDpi)
            If measuredWidth > maxWidth Then
                Dim fittingTextSize As Single = paint.TextSize * (maxWidth / measuredWidth)
                paint.TextSize = Math.Max(12.2F * safeDpi, fittingTextSize)
            End If

            ' Horizontal centering comes from TextAlign.Center with x at MidX; the vertical
            ' baseline is left to the typography helper.
            Dim centerY As Single = ctx.Typography.BaselineY(bounds, paint)
            canvas.DrawText(text, bounds.MidX, centerY, paint)
        End Using
    End Sub

End Class
End Namespace
