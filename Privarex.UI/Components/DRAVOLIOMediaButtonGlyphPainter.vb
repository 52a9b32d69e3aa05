' Draws the stroked vector icons used on media buttons, with one private routine per glyph kind,
' each scaled from the target rectangle. Draw dispatches on the kind, and kinds not listed in its
' Select draw nothing. Geometry is mostly given as fractions of the rect's width or height, with
' minimum lengths in DIP multiplied by the DPI scale so that small icons keep visible marks.
' Stroke paints come from CreateIconStroke, except in DrawFlipGlyph, which builds an equivalent
' paint inline; the 1:1 label uses a separate fill text paint. Each paint is disposed by the
' routine that creates it.
Imports System
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOMediaButtonGlyphPainter
    Private Sub New()
    End Sub

    Friend Shared Sub Draw(canvas As SKCanvas, glyphKind As DRAVOLIOMediaButtonGlyphKind, rect As SKRect, dpi As Single, color As SKColor)
        ' Rects of 1 px or smaller in either dimension are skipped, matching the guards in the
        ' content painter.
        If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
            Return
        End If

        Select Case glyphKind
            Case DRAVOLIOMediaButtonGlyphKind.ZoomIn
                DrawZoomGlyph(canvas, rect, dpi, color, True)
            Case DRAVOLIOMediaButtonGlyphKind.ZoomOut
                DrawZoomGlyph(canvas, rect, dpi, color, False)
            Case DRAVOLIOMediaButtonGlyphKind.Fit
                DrawFitGlyph(canvas, rect, dpi, color)
            Case DRAVOLIOMediaButtonGlyphKind.Actual
                DrawActualSizeGlyph(canvas, rect, dpi, color)
            Case DRAVOLIOMediaButtonGlyphKind.RotateLeft
                DrawRotateGlyph(canvas, rect, dpi, color, False)
            Case DRAVOLIOMediaButtonGlyphKind.RotateRight
                DrawRotateGlyph(canvas, rect, dpi, color, True)
            Case DRAVOLIOMediaButtonGlyphKind.Export
                DrawExportGlyph(canvas, rect, dpi, color)
            Case DRAVOLIOMediaButtonGlyphKind.Reset
                DrawResetGlyph(canvas, rect, dpi, color)
            Case DRAVOLIOMediaButtonGlyphKind.FlipHorizontal
                DrawFlipGlyph(canvas, rect, dpi, color, False)
            Case DRAVOLIOMediaButtonGlyphKind.FlipVertical
                DrawFlipGlyph(canvas, rect, dpi, color, True)
        End Select
    End Sub

    ''' <summary>
    ''' Stroke width is thicknessDip scaled by DPI, floored at 1.35 px so thin strokes stay visible
    ''' at low scale; round caps and joins soften the line ends. The caller owns the returned paint
    ''' and must dispose it.
    ''' </summary>
    Private Shared Function CreateIconStroke(dpi As Single, color As SKColor, Optional thicknessDip As Single = 1.68F) As SKPaint
        Return New SKPaint With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.35F, thicknessDip * General.PixelSnap.SafeDpi(dpi)),
            .Color = color,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }
    End Function

    Private Shared Sub DrawZoomGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, plus As Boolean)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Using paint As SKPaint = CreateIconStroke(safeDpi, color)
            ' The lens center sits up and to the left of the rect center (43%, 40%), leaving room
            ' for the handle toward the bottom-right; the radius is a quarter of the shorter side.
            Dim cx As Single = rect.Left + rect.Width * 0.43F
            Dim cy As Single = rect.Top + rect.Height * 0.4F
            Dim radius As Single = Math.Min(rect.Width, rect.Height) * 0.25F
            canvas.DrawCircle(cx, cy, radius, paint)
            ' The handle starts 0.68 × radius along both axes, about 0.96 × radius from the center
            ' on the diagonal. It therefore begins at the lens rim and ends 14% in from the
            ' bottom-right corner.
            Dim handleStartX As Single = cx + radius * 0.68F
            Dim handleStartY As Single = cy + radius * 0.68F
            canvas.DrawLine(handleStartX, handleStartY, rect.Right - rect.Width * 0.14F, rect.Bottom - rect.Height * 0.14F, paint)
            ' Half-length of the minus bar, at least 4.8 DIP. In a 20 px icon at scale 1 the
            ' radius is 5, so max(4.8, 2.7) = 4.8 and the bar nearly reaches the rim; a plus adds
            ' a vertical bar of the same length.
            Dim markHalf As Single = Math.Max(4.8F * safeDpi, radius * 0.54F)
            canvas.DrawLine(cx - markHalf, cy, cx + markHalf, cy, paint)
            If plus Then
                canvas.DrawLine(cx, cy - markHalf, cx, cy + markHalf, paint)
            End If
        End Using
    End Sub

    Private Shared Sub DrawFitGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
        Using paint As SKPaint = CreateIconStroke(General.PixelSnap.SafeDpi(dpi), color)
            ' Both the inset and the corner arm length come from the width, even on the vertical
            ' axis, so the four L-shaped corners are only even when the rect is about square.
            Dim inset As Single = rect.Width * 0.18F
            Dim cornerLength As Single = rect.Width * 0.205F
            Dim left As Single = rect.Left + inset
            Dim right As Single = rect.Right - inset
            Dim top As Single = rect.Top + inset
            Dim bottom As Single = rect.Bottom - inset
            canvas.DrawLine(left, top, left + cornerLength, top, paint)
            canvas.DrawLine(left, top, left, top + cornerLength, paint)
            canvas.DrawLine(right, top, right - cornerLength, top, paint)
            canvas.DrawLine(right, top, right, top + cornerLength, paint)
            canvas.DrawLine(left, bottom, left + cornerLength, bottom, paint)
            canvas.DrawLine(left, bottom, left, bottom - cornerLength, paint)
            canvas.DrawLine(right, bottom, right - cornerLength, bottom, paint)
            canvas.DrawLine(right, bottom, right, bottom - cornerLength, paint)
        End Using
    End Sub

    Private Shared Sub DrawActualSizeGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Using framePaint As SKPaint = CreateIconStroke(safeDpi, color, 1.62F)
            Dim inset As Single = rect.Width * 0.18F
            Dim frame As New SKRect(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset)
            ' The corner radius is 6% of the width, with a 2 DIP minimum.
            Dim cornerRadius As Single = Math.Max(2.0F * safeDpi, rect.Width * 0.06F)
            canvas.DrawRoundRect(frame, cornerRadius, cornerRadius, framePaint)
            ' Two short diagonals cut across the frame's top-left and bottom-right corners; each
            ' is 12% of the width, with a 3.8 DIP minimum.
            Dim hintLength As Single = Math.Max(3.8F * safeDpi, rect.Width * 0.12F)
            canvas.DrawLine(frame.Left, frame.Top + hintLength, frame.Left + hintLength, frame.Top, framePaint)
            canvas.DrawLine(frame.Right - hintLength, frame.Bottom, frame.Right, frame.Bottom - hintLength, framePaint)

            ' Text size is 23% of the rect height, with an 8 DIP minimum.
            Using textPaint As New SKPaint With {
                .IsAntialias = True,
                .SubpixelText = True,
                .TextAlign = SKTextAlign.Center,
                .TextSize = Math.Max(8.0F * safeDpi, rect.Height * 0.23F),
                .Color = color,
                .FakeBoldText = True
            }
                Dim metrics As SKFontMetrics = textPaint.FontMetrics
                ' In Skia metrics Ascent is negative and Descent positive, so subtracting their
                ' mean centers the glyphs vertically. For example, ascent -10 and descent 3 put
                ' the baseline 3.5 px below the frame's middle.
                Dim textBaseline As Single = frame.MidY - (metrics.Ascent + metrics.Descent) * 0.5F
                canvas.DrawText("1:1", frame.MidX, textBaseline, textPaint)
            End Using
        End Using
    End Sub

    Private Shared Sub DrawRotateGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, clockwise As Boolean)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Using paint As SKPaint = CreateIconStroke(safeDpi, color)
            Dim inset As Single = rect.Width * 0.19F
            Dim arcRect As New SKRect(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset)
            ' The clockwise arc sweeps 285° from 208°. The other branch mirrors it across the
            ' vertical axis: -28° is 180° − 208°, and the sweep is negated.
            If clockwise Then
                canvas.DrawArc(arcRect, 208.0F, 285.0F, False, paint)
                ' The arrowhead is two strokes meeting at a tip on the right edge, a third of the
                ' way down the arc box; wing length is 13% of the width, with a 5 DIP minimum.
                Dim tip As New SKPoint(arcRect.Right - arcRect.Width * 0.02F, arcRect.Top + arcRect.Height * 0.33F)
                Dim wingLength As Single = Math.Max(5.0F * safeDpi, rect.Width * 0.13F)
                canvas.DrawLine(tip.X, tip.Y, tip.X - wingLength * 0.95F, tip.Y - wingLength * 0.12F, paint)
                canvas.DrawLine(tip.X, tip.Y, tip.X - wingLength * 0.25F, tip.Y + wingLength * 0.9F, paint)
            Else
                canvas.DrawArc(arcRect, -28.0F, -285.0F, False, paint)
                ' Mirrored tip on the left edge: the wing x offsets change sign while the y
                ' offsets stay the same.
                Dim tip As New SKPoint(arcRect.Left + arcRect.Width * 0.02F, arcRect.Top + arcRect.Height * 0.33F)
                Dim wingLength As Single = Math.Max(5.0F * safeDpi, rect.Width * 0.13F)
                canvas.DrawLine(tip.X, tip.Y, tip.X + wingLength * 0.95F, tip.Y - wingLength * 0.12F, paint)
                canvas.DrawLine(tip.X, tip.Y, tip.X + wingLength * 0.25F, tip.Y + wingLength * 0.9F, paint)
            End If
        End Using
    End Sub

    Private Shared Sub DrawExportGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Using paint As SKPaint = CreateIconStroke(safeDpi, color)
            Dim cx As Single = rect.MidX
            ' Vertical layout as fractions of the height: arrow tip at 13%, shaft tail at 64%,
            ' tray floor 12% above the bottom; the tray sides are inset 19% of the width.
            Dim topY As Single = rect.Top + rect.Height * 0.13F
            Dim tailY As Single = rect.Top + rect.Height * 0.64F
            Dim trayY As Single = rect.Bottom - rect.Height * 0.12F
            Dim trayLeft As Single = rect.Left + rect.Width * 0.19F
            Dim trayRight As Single = rect.Right - rect.Width * 0.19F
            Dim arrowHalf As Single = Math.Max(5.0F * safeDpi, rect.Width * 0.18F)
            ' The shaft runs up from tailY to the tip, and the tray walls start at the same tailY,
            ' so the bottom of the shaft lines up with the top of the open tray.
            canvas.DrawLine(cx, tailY, cx, topY, paint)
            canvas.DrawLine(cx, topY, cx - arrowHalf, topY + arrowHalf, paint)
            canvas.DrawLine(cx, topY, cx + arrowHalf, topY + arrowHalf, paint)
            canvas.DrawLine(trayLeft, tailY, trayLeft, trayY, paint)
            canvas.DrawLine(trayLeft, trayY, trayRight, trayY, paint)
            canvas.DrawLine(trayRight, trayY, trayRight, tailY, paint)
        End Using
    End Sub

    Private Shared Sub DrawResetGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Using paint As SKPaint = CreateIconStroke(safeDpi, color)
            Dim inset As Single = rect.Width * 0.18F
            Dim arcRect As New SKRect(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset)
            ' Sweeps 310° from 205°, wider than the rotate glyph's 285°. The arrowhead tip sits
            ' near the right edge, a quarter of the way down.
            canvas.DrawArc(arcRect, 205.0F, 310.0F, False, paint)
            Dim tip As New SKPoint(arcRect.Right - arcRect.Width * 0.05F, arcRect.Top + arcRect.Height * 0.25F)
            Dim wingLength As Single = Math.Max(4.8F * safeDpi, rect.Width * 0.125F)
            canvas.DrawLine(tip.X, tip.Y, tip.X - wingLength * 0.85F, tip.Y - wingLength * 0.08F, paint)
            canvas.DrawLine(tip.X, tip.Y, tip.X - wingLength * 0.18F, tip.Y + wingLength * 0.88F, paint)
        End Using
    End Sub

    Private Shared Sub DrawFlipGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, vertical As Boolean)
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        ' Same width formula as CreateIconStroke with its default 1.68 DIP, but the paint below is
        ' built inline and does not dither.
        Dim strokeThickness As Single = Math.Max(1.35F, 1.68F * safeDpi)
        Dim cx As Single = rect.MidX
        Dim cy As Single = rect.MidY
        Dim top As Single = rect.Top + rect.Height * 0.15F
        Dim bottom As Single = rect.Bottom - rect.Height * 0.15F
        Dim left As Single = rect.Left + rect.Width * 0.12F
        Dim right As Single = rect.Right - rect.Width * 0.12F
        ' Arrowhead half-width, at least 4.4 DIP. The shafts stop 0.45 × wingHalf short of the
        ' axis line, so they never meet it.
        Dim wingHalf As Single = Math.Max(4.4F * safeDpi, rect.Width * 0.132F)

        Using paint As New SKPaint With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = strokeThickness,
            .Color = color,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }
            ' When vertical is True, this draws a horizontal axis with arrows pointing up and
            ' down; otherwise it draws a vertical axis with arrows pointing left and right.
            If vertical Then
                canvas.DrawLine(left, cy, right, cy, paint)
                canvas.DrawLine(cx, top, cx, cy - wingHalf * 0.45F, paint)
                canvas.DrawLine(cx - wingHalf, top + wingHalf, cx, top, paint)
                canvas.DrawLine(cx + wingHalf, top + wingHalf, cx, top, paint)
                canvas.DrawLine(cx, cy + wingHalf * 0.45F, cx, bottom, paint)
                canvas.DrawLine(cx - wingHalf, bottom - wingHalf, cx, bottom, paint)
                canvas.DrawLine(cx + wingHalf, bottom - wingHalf, cx, bottom, paint)
            Else
                canvas.DrawLine(cx, top, cx, bottom, paint)
                canvas.DrawLine(left, cy, cx - wingHalf * 0.45F, cy, paint)
                canvas.DrawLine(left + wingHalf, cy - wingHalf, left, cy, paint)
                canvas.DrawLine(left + wingHalf, cy + wingHalf, left, cy, paint)
                canvas.DrawLine(cx + wingHalf * 0.45F, cy, right, cy, paint)
                canvas.DrawLine(right - wingHalf, cy - wingHalf, right, cy, paint)
                canvas.DrawLine(right - wingHalf, cy + wingHalf, right, cy, paint)
            End If
        End Using
    End Sub

End Class
End Namespace
