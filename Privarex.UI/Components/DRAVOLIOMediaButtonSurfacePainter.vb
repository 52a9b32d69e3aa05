' Paints the chrome of one media button from a resolved palette, back to front: elevation shadow,
' gradient body, bottom shade, side rim, borders, then a top highlight. Offsets, stroke widths and
' blur scale with a sanitized dpi. Inner shapes reduce the corner radius by their inset, with a
' floor of 1, so their curves follow the outer outline. The passes that can be switched off check
' their palette colour's alpha and return early when it is 0.
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaButtonSurfacePainter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Needs a canvas and a rectangle larger than 1 px on each side. Changing the call order
        ''' changes which layers cover which.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single,
                               palette As DRAVOLIOMediaButtonPalette)
            Dim safeDpi As Single

            If canvas Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            safeDpi = PixelSnap.SafeDpi(dpi)

            DrawSoftElevation(canvas, rect, radius, safeDpi, palette)
            DrawBody(canvas, rect, radius, palette)
            DrawBottomShade(canvas, rect, radius, safeDpi, palette)
            DrawSideRim(canvas, rect, radius, safeDpi, palette)
            DrawBorder(canvas, rect, radius, safeDpi, palette)
            DrawTopHighlight(canvas, rect, radius, safeDpi, palette)

        End Sub

        ''' <summary>
        ''' The shadow rectangle is shifted down (1.1*dpi at the top, 2.2*dpi at the bottom) and
        ''' blurred by 3.6*dpi. It is not clipped, so it shows below the button. Pressed and
        ''' disabled palettes set alpha 0, which skips it.
        ''' </summary>
        Private Shared Sub DrawSoftElevation(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single,
                                             palette As DRAVOLIOMediaButtonPalette)
            Dim shadowRect As SKRect

            If palette.Shadow.Alpha = 0 Then Return

            shadowRect = New SKRect(rect.Left, rect.Top + 1.1F * dpi, rect.Right, rect.Bottom + 2.2F * dpi)
            DRAVOLIOShadowPainter.DrawImmediateBlurredRoundRectShadow(canvas, shadowRect, radius, 3.6F * dpi, palette.Shadow)

        End Sub

        ''' <summary>
        ''' Fills the rounded rectangle with a vertical gradient from TopFill to BottomFill. Clamp
        ''' mode holds the end colours outside the gradient line.
        ''' </summary>
        Private Shared Sub DrawBody(canvas As SKCanvas, rect As SKRect, radius As Single,
                                    palette As DRAVOLIOMediaButtonPalette)
            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(rect.MidX, rect.Top),
                New SKPoint(rect.MidX, rect.Bottom),
                New SKColor() {palette.TopFill, palette.BottomFill},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                Using paint As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.DrawRoundRect(rect, radius, radius, paint)
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Darkens the lower 38% of the button, inset 1.5*dpi at the sides and 1*dpi at the bottom.
        ''' The gradient runs from transparent at the top of the band to BottomShade at its bottom.
        ''' </summary>
        Private Shared Sub DrawBottomShade(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single,
                                           palette As DRAVOLIOMediaButtonPalette)
            Dim shadeRect As SKRect

            If palette.BottomShade.Alpha = 0 Then Return

            shadeRect = New SKRect(rect.Left + 1.5F * dpi, rect.Top + rect.Height * 0.62F,
                                   rect.Right - 1.5F * dpi, rect.Bottom - 1.0F * dpi)
            If shadeRect.Width <= 1.0F OrElse shadeRect.Height <= 1.0F Then Return

            Using clipPath As SKPath = New SKPath()
                clipPath.AddRoundRect(rect, radius, radius, SKPathDirection.Clockwise)
                ' The clip keeps the shade inside the button's rounded outline. Restore must pair
                ' with Save, or the clip would stay on the canvas for the passes drawn after it.
                canvas.Save()
                canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)

                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(shadeRect.MidX, shadeRect.Top),
                    New SKPoint(shadeRect.MidX, shadeRect.Bottom),
                    New SKColor() {ColorMath.WithAlpha(palette.BottomShade, 0.0F), palette.BottomShade},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                    Using shadePaint As SKPaint = New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                    }
                        canvas.DrawRoundRect(shadeRect, Math.Max(1.0F, radius - 2.0F * dpi),
                                             Math.Max(1.0F, radius - 2.0F * dpi), shadePaint)
                    End Using
                End Using

                canvas.Restore()
            End Using

        End Sub

        ''' <summary>
        ''' A thin stroke inset 1.2*dpi, at least 0.5 px wide, that lightens the inner edge.
        ''' Disabled palettes keep a faint rim, with alpha 8 instead of 20.
        ''' </summary>
        Private Shared Sub DrawSideRim(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single,
                                       palette As DRAVOLIOMediaButtonPalette)
            Dim rimRect As SKRect

            If palette.SideRim.Alpha = 0 Then Return

            rimRect = PixelSnap.InsetAll(rect, 1.2F * dpi)
            If rimRect.Width <= 1.0F OrElse rimRect.Height <= 1.0F Then Return

            Using rimPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.5F, 0.64F * dpi),
                .Color = palette.SideRim
            }
                canvas.DrawRoundRect(rimRect, Math.Max(1.0F, radius - 1.2F * dpi),
                                     Math.Max(1.0F, radius - 1.2F * dpi), rimPaint)
            End Using

        End Sub

        ''' <summary>
        ''' A stroke straddles its path. Insetting the outer outline by 0.5*dpi keeps most of its
        ''' 0.88*dpi width inside rect. The inner stroke has no alpha check, so it is always drawn.
        ''' </summary>
        Private Shared Sub DrawBorder(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single,
                                      palette As DRAVOLIOMediaButtonPalette)
            Dim outerRect As SKRect = PixelSnap.InsetAll(rect, 0.5F * dpi)
            Dim innerRect As SKRect

            Using outerPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.65F, 0.88F * dpi),
                .Color = palette.Stroke
            }
                canvas.DrawRoundRect(outerRect, Math.Max(1.0F, radius - 0.5F * dpi),
                                     Math.Max(1.0F, radius - 0.5F * dpi), outerPaint)
            End Using

            innerRect = PixelSnap.InsetAll(rect, 1.35F * dpi)
            Using innerPaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.5F, 0.64F * dpi),
                .Color = palette.InnerStroke
            }
                canvas.DrawRoundRect(innerRect, Math.Max(1.0F, radius - 1.35F * dpi),
                                     Math.Max(1.0F, radius - 1.35F * dpi), innerPaint)
            End Using

        End Sub

        ''' <summary>
        ''' A band from 3.8*dpi below the top down to max(11*dpi, 34% of the height), inset 4.8*dpi
        ''' at the sides, fading from Highlight to transparent. Example at dpi 1, height 76: it
        ''' spans top+3.8 to top+25.84.
        ''' </summary>
        Private Shared Sub DrawTopHighlight(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single,
                                            palette As DRAVOLIOMediaButtonPalette)
            Dim highlightRect As SKRect

            If palette.Highlight.Alpha = 0 Then Return

            highlightRect = New SKRect(rect.Left + 4.8F * dpi, rect.Top + 3.8F * dpi,
                                       rect.Right - 4.8F * dpi, rect.Top + Math.Max(11.0F * dpi, rect.Height * 0.34F))
            If highlightRect.Width <= 1.0F OrElse highlightRect.Height <= 1.0F Then Return

            Using clipPath As SKPath = New SKPath()
                clipPath.AddRoundRect(rect, radius, radius, SKPathDirection.Clockwise)
                canvas.Save()
                ' The clip is needed because the band's own corner radius can extend past the
                ' button's curve near the top corners. Restore below undoes the clip.
                canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)

                Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(highlightRect.MidX, highlightRect.Top),
                    New SKPoint(highlightRect.MidX, highlightRect.Bottom),
                    New SKColor() {palette.Highlight, ColorMath.WithAlpha(palette.Highlight, 0.0F)},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                    Using highlightPaint As SKPaint = New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                    }
                        canvas.DrawRoundRect(highlightRect, Math.Max(1.0F, radius - 3.0F * dpi),
                                             Math.Max(1.0F, radius - 3.0F * dpi), highlightPaint)
                    End Using
                End Using

                canvas.Restore()
            End Using

        End Sub

    End Class

End Namespace
