Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Paints the woven-slate texture: a dark slate gradient crossed by a faint basket-weave of
    ''' short strands, with a light top edge and a thin outline. Owns its paints, so one instance
    ''' is used per draw and then disposed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWovenSlateTexturePainter
        Implements IDisposable

        ''' <summary>
        ''' The gradient shader is attached to this paint only for the one fill in Draw and is
        ''' cleared right after, so the paint carries no shader from one draw to the next.
        ''' </summary>
        Private ReadOnly _fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
        ''' <summary>
        ''' Round caps end each weave strand in a soft dot instead of a square cut.
        ''' </summary>
        Private ReadOnly _strandPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round}
        ''' <summary>
        ''' This paint is shared by the top highlight and the outline; Draw sets its colour before
        ''' each of the two uses.
        ''' </summary>
        Private ReadOnly _edgePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke}
        ''' <summary>
        ''' Set once by Dispose, after which Draw returns at once and never touches the disposed
        ''' paints.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' The radius is in DIP and scaled by dpi here; a 4 px floor keeps the corners rounded.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single, cornerRadiusDip As Single)
            ' A null canvas or a zero-sized or inverted rect draws nothing.
            If _disposed OrElse canvas Is Nothing OrElse rectPx.Width <= 0.0F OrElse rectPx.Height <= 0.0F Then Return

            ' A zero, negative, NaN or infinite dpi falls back to 1, so the texture draws at DIP
            ' size instead of vanishing.
            Dim scale As Single = If(dpi > 0.0F AndAlso Not Single.IsNaN(dpi) AndAlso Not Single.IsInfinity(dpi), dpi, 1.0F)
            ' Example: 2 DIP at dpi 1.5 gives 3 px, which is raised to 4; 6 DIP at dpi 1.5 gives 9
            ' px.
            Dim radius As Single = Math.Max(4.0F, cornerRadiusDip * scale)

            Using shape As New SKRoundRect(rectPx, radius, radius)
                ' The gradient runs straight down from the lighter slate at the top to the darker
                ' one at the bottom, and Clamp holds the end colours beyond the rect.
                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(rectPx.Left, rectPx.Top),
                    New SKPoint(rectPx.Left, rectPx.Bottom),
                    New SKColor() {New SKColor(58, 66, 78), New SKColor(38, 44, 54)},
                    Nothing,
                    SKShaderTileMode.Clamp)
                    _fillPaint.Shader = shader
                    canvas.DrawRoundRect(shape, _fillPaint)
                    _fillPaint.Shader = Nothing
                End Using

                ' The clip sits between Save and RestoreToCount in Finally, so it is removed even
                ' if the weave throws. Without it, the highlight and outline drawn afterwards
                ' would be clipped too.
                Dim saveCount As Integer = canvas.Save()
                Try
                    canvas.ClipRoundRect(shape, SKClipOperation.Intersect, True)
                    DrawWeave(canvas, rectPx, scale)
                Finally
                    canvas.RestoreToCount(saveCount)
                End Try

                _edgePaint.StrokeWidth = Math.Max(1.0F, scale)
                _edgePaint.Color = New SKColor(255, 255, 255, 26)
                ' The highlight sits half a dpi unit below the top and stops one radius short of
                ' each side, so it stays off the rounded corners.
                canvas.DrawLine(rectPx.Left + radius, rectPx.Top + (0.5F * scale), rectPx.Right - radius, rectPx.Top + (0.5F * scale), _edgePaint)
                _edgePaint.Color = New SKColor(0, 0, 0, 70)
                ' The outline is drawn after the clip is restored, because half of its stroke
                ' falls outside the shape.
                canvas.DrawRoundRect(shape, _edgePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Cells of 8 DIP alternate between two horizontal and two vertical strands, which reads as
        ''' an over-under weave.
        ''' </summary>
        Private Sub DrawWeave(canvas As SKCanvas, rectPx As SKRect, scale As Single)
            ' At dpi 2 a cell is 16 px and the inset is 3 px.
            Dim cell As Single = 8.0F * scale
            Dim inset As Single = 1.5F * scale
            ' Strands are never thinner than 1 px.
            _strandPaint.StrokeWidth = Math.Max(1.0F, 1.2F * scale)

            Dim row As Integer = 0
            Dim y As Single = rectPx.Top
            ' The last row and column may run past the rect; the rounded clip set in Draw trims
            ' them.
            While y < rectPx.Bottom
                Dim column As Integer = 0
                Dim x As Single = rectPx.Left
                While x < rectPx.Right
                    ' Cells form a checkerboard: cell (0,0) is horizontal, while (0,1) and (1,0)
                    ' are vertical.
                    Dim horizontal As Boolean = ((row + column) Mod 2) = 0
                    _strandPaint.Color = If(horizontal, New SKColor(255, 255, 255, 14), New SKColor(0, 0, 0, 34))

                    For strand As Integer = 1 To 2
                        ' The two strands sit at one third and two thirds of the cell, so a 16 px
                        ' cell puts them at about 5.33 and 10.67 px.
                        Dim offset As Single = cell * strand / 3.0F
                        If horizontal Then
                            ' The inset at both ends leaves a small gap between neighbouring
                            ' cells.
                            canvas.DrawLine(x + inset, y + offset, x + cell - inset, y + offset, _strandPaint)
                        Else
                            canvas.DrawLine(x + offset, y + inset, x + offset, y + cell - inset, _strandPaint)
                        End If
                    Next

                    x += cell
                    column += 1
                End While

                y += cell
                row += 1
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second call to Dispose does nothing.
            If _disposed Then Return
            _disposed = True
            _fillPaint.Dispose()
            _strandPaint.Dispose()
            _edgePaint.Dispose()
        End Sub
    End Class

End Namespace
