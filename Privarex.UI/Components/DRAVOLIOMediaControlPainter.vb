' Paints a rounded chip behind compact footer controls: an antialiased, dithered fill in the
' normal or selected control color, then a border stroke over the same rounded rect.
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaControlPainter

        Private Sub New()
            ' Static drawing helper for compact media footer controls.
        End Sub

        Friend Shared Sub DrawChipSurface(canvas As SKCanvas, rect As SKRect, style As DRAVOLIOMediaVisualStyle, dpi As Single, selected As Boolean)
            ' Draws nothing for a missing canvas or style, or for a rect one pixel or less on
            ' either side.
            If canvas Is Nothing OrElse style Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' The corner radius follows the height, so a 30px tall chip gets about 9.6px corners
            ' before SafeRadius.
            Dim radius As Single = PixelSnap.SafeRadius(rect.Height * 0.32F)
            Dim fillColor As SKColor = If(selected, style.Control.FillSelected, style.Control.Fill)

            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor
            }
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            ' The border is drawn after the fill so it stays on top; its width follows DPI but
            ' never drops below one pixel.
            Using borderPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, PixelSnap.SafeDpi(dpi)),
                .Color = style.Control.Border
            }
                canvas.DrawRoundRect(rect, radius, radius, borderPaint)
            End Using
        End Sub

    End Class

End Namespace
