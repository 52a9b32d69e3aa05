' Paints the translucent body of a rounded surface on a Skia canvas in three layers. The layers
' are a vertical three-stop gradient fill, a near-transparent wash over the whole shape, and a
' fading haze band along the top edge. The instance method only checks the disposed flag and
' forwards to the shared DrawCrystalIceMaterialBody, which does all the work and can be called
' without an instance. Both haze layers are clipped to the same rounded rectangle as the fill, so
' they never spill past the corners.
Imports SkiaSharp

Namespace Rendering
    Friend NotInheritable Class DRAVOLIOCrystalIceSurfacePainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose; after that DrawCrystalIceBody draws nothing. The painter holds no
        ''' other resources.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Me._disposed Then
                Me._disposed = True
            End If
        End Sub

        ''' <summary>
        ''' Forwards the colours, geometry and DPI to the shared painter unless this instance has
        ''' been disposed.
        ''' </summary>
        Friend Sub DrawCrystalIceBody(canvas As SKCanvas,
                                      baseRect As SKRect,
                                      radius As Single,
                                      dpi As Single,
                                      fam As Privarex.UI.Values.CommonEnums.SurfaceFamily,
                                      topCol As SKColor,
                                      midCol As SKColor,
                                      botCol As SKColor,
                                      wash As SKColor)
            If Me._disposed Then
                Return
            End If

            DrawCrystalIceMaterialBody(
                canvas,
                baseRect,
                radius,
                dpi,
                topCol,
                midCol,
                botCol,
                wash)
        End Sub

        Friend Shared Sub DrawCrystalIceMaterialBody(canvas As SKCanvas,
                                                           baseRect As SKRect,
                                                           radius As Single,
                                                           dpi As Single,
                                                           topCol As SKColor,
                                                           midCol As SKColor,
                                                           botCol As SKColor,
                                                           wash As SKColor)
            ' A missing canvas, or a rect of 1 pixel or less in either dimension, draws nothing.
            If canvas Is Nothing OrElse
               baseRect.Width <= 1.0F OrElse
               baseRect.Height <= 1.0F Then
                Return
            End If

            ' DPI and radius pass through the PixelSnap helpers before any geometry uses them.
            dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)
            radius = Privarex.UI.General.PixelSnap.SafeRadius(radius)

            ' Each gradient stop is a MixLinear blend of two neighbouring theme colours rather
            ' than a raw colour, which softens the contrast between bands.
            Dim upperHazeTop = Privarex.UI.Values.ColorMath.MixLinear(topCol, midCol, 0.55F)
            Dim lowerHazeTop = Privarex.UI.Values.ColorMath.MixLinear(midCol, botCol, 0.1F)
            Dim lowerHazeBottom = Privarex.UI.Values.ColorMath.MixLinear(botCol, midCol, 0.12F)

            ' The gradient runs down the vertical centre line with its middle stop at 46% of the
            ' height; Clamp holds the end colours at the edges.
            Using gg = SKShader.CreateLinearGradient(
                New SKPoint(baseRect.MidX, baseRect.Top),
                New SKPoint(baseRect.MidX, baseRect.Bottom),
                New SKColor() {
                    upperHazeTop,
                    lowerHazeTop,
                    lowerHazeBottom
                },
                New Single() {0.0F, 0.46F, 1.0F},
                SKShaderTileMode.Clamp),
             pFillMain As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Shader = gg,
                .Style = SKPaintStyle.Fill
            }
                canvas.DrawRoundRect(baseRect, radius, radius, pFillMain)
            End Using

            ' The wash is blended toward the mid colour and forced to alpha 5, so it only tints.
            ' It is drawn as a plain rect inside the rounded clip, which trims the corners.
            Dim washHaze = Privarex.UI.Values.ColorMath.MixLinear(wash, midCol, 0.34F).WithAlpha(CByte(5))
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(
            canvas,
            baseRect,
            radius,
            Sub()
                Using pWash As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Color = washHaze,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.SrcOver
                }
                    canvas.DrawRect(baseRect, pWash)
                End Using
            End Sub)

            ' The top haze band is at least 3 × dpi tall and otherwise 22% of the height, capped
            ' at the body bottom. A height of 40 at dpi 1 gives 8.8, and a height of 10 at dpi 2
            ' gives 6.
            Dim lowerBottomHazeHeight = Math.Max(3.0F * dpi, baseRect.Height * 0.22F)
            Dim lowerBottomHazeRect = New SKRect(
            baseRect.Left,
            baseRect.Top,
            baseRect.Right,
            Math.Min(baseRect.Bottom, baseRect.Top + lowerBottomHazeHeight)
        )
            ' Bands of 1 pixel or less are skipped. The gradient goes from alpha 5 at the top edge
            ' to fully transparent at the band bottom, so the haze fades out without a visible
            ' edge.
            If lowerBottomHazeRect.Height > 1.0F Then
                Dim lowerBottomHazeColor = Privarex.UI.Values.ColorMath.MixLinear(topCol, midCol, 0.42F).WithAlpha(CByte(5))
                Dim clearHazeColor = Privarex.UI.Values.ColorMath.WithAlpha(lowerBottomHazeColor, 0.0F)
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius,
                    Sub()
                        Using pLowerBottomHaze = SKShader.CreateLinearGradient(
                        New SKPoint(lowerBottomHazeRect.Left, lowerBottomHazeRect.Top),
                        New SKPoint(lowerBottomHazeRect.Left, lowerBottomHazeRect.Bottom),
                        New SKColor() {lowerBottomHazeColor, clearHazeColor},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                            Using pHaze As New SKPaint With {
                                .IsAntialias = True,
                                .IsDither = True,
                                .Shader = pLowerBottomHaze,
                                .Style = SKPaintStyle.Fill,
                                .BlendMode = SKBlendMode.SrcOver
                            }
                                canvas.DrawRect(lowerBottomHazeRect, pHaze)
                            End Using
                        End Using
                    End Sub)
            End If

        End Sub
    End Class
End Namespace
