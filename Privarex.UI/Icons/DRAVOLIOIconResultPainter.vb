Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Icons

    ''' <summary>
    ''' Draws a resolved icon: the loaded image fitted into the rect (centred, aspect kept), or
    ''' else its built-in glyph in a neutral grey that reads on light and dark rows.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOIconResultPainter

        Private Shared ReadOnly GlyphColor As New SKColor(128, 136, 148)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Opacity runs from 0 (nothing drawn) to 1; values outside are clamped.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas, result As DRAVOLIOIconResult, rect As SKRect, dpi As Single, opacity As Single)
            If canvas Is Nothing OrElse result Is Nothing OrElse Not result.HasIcon Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim alpha As Single = If(Single.IsNaN(opacity), 1.0F, Math.Max(0.0F, Math.Min(1.0F, opacity)))
            If alpha <= 0.0F Then Return

            If result.HasSkImage Then
                Dim image As SKImage = result.Image
                If image.Width <= 0 OrElse image.Height <= 0 Then Return

                Dim fit As Single = Math.Min(rect.Width / image.Width, rect.Height / image.Height)
                Dim width As Single = image.Width * fit
                Dim height As Single = image.Height * fit
                Dim target As New SKRect(rect.MidX - width / 2.0F, rect.MidY - height / 2.0F, rect.MidX + width / 2.0F, rect.MidY + height / 2.0F)

                Using paint As New SKPaint() With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High, .Color = SKColors.White.WithAlpha(CByte(Math.Round(255.0F * alpha)))}
                    canvas.DrawImage(image, target, paint)
                End Using
                Return
            End If

            DRAVOLIOIconPainter.Draw(canvas, rect, dpi, result.IconKind, GlyphColor.WithAlpha(CByte(Math.Round(GlyphColor.Alpha * alpha))))
        End Sub

    End Class

End Namespace
