' Paints a surface's header band from the colours in a DRAVOLIOSurfaceHeaderChromePlan: a vertical
' three-colour gradient, an optional soft-light gloss over its upper part, and a separator line
' along its bottom edge. Every draw runs inside WithClipRoundRect on the base rectangle. The
' header is drawn as a plain rectangle and the base rectangle's rounded corners trim it.
' DrawBackground paints the gloss after the fill, because the soft-light blend depends on the
' colours already underneath. DrawSeparator is a separate call the caller makes.
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceHeaderChromePainter
    Private Sub New()
    End Sub

    Friend Shared Sub DrawBackground(canvas As SKCanvas,
                                     headerRectPx As SKRect,
                                     baseRectPx As SKRect,
                                     cornerRadiusPx As Single,
                                     plan As DRAVOLIOSurfaceHeaderChromePlan,
                                     shouldDrawGloss As Boolean)
        ' A null canvas or an empty header rectangle skips both the fill and the gloss.
        If canvas Is Nothing OrElse headerRectPx.IsEmpty Then Return

        ' Stops at 0, 0.5 and 1 put the plan's mid colour exactly halfway down the header. Clamp
        ' mode holds the end colours if the paint reaches past the rectangle.
        Using shader = SKShader.CreateLinearGradient(
            New SKPoint(headerRectPx.Left, headerRectPx.Top),
            New SKPoint(headerRectPx.Left, headerRectPx.Bottom),
            {plan.HeaderTop, plan.HeaderMid, plan.HeaderBottom},
            {0.0F, 0.5F, 1.0F},
            SKShaderTileMode.Clamp)

            Using glossPaint = New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRectPx, cornerRadiusPx,
                                                             Sub() canvas.DrawRect(headerRectPx, glossPaint))
            End Using
        End Using

        If shouldDrawGloss Then DrawGloss(canvas, headerRectPx, baseRectPx, cornerRadiusPx, plan.HeaderSheen)
    End Sub

    Friend Shared Sub DrawSeparator(canvas As SKCanvas,
                                    headerRectPx As SKRect,
                                    baseRectPx As SKRect,
                                    cornerRadiusPx As Single,
                                    dpi As Single,
                                    plan As DRAVOLIOSurfaceHeaderChromePlan)
        If canvas Is Nothing OrElse headerRectPx.IsEmpty Then Return

        ' Placing the line half a pixel above the bottom edge keeps the stroke inside the header.
        ' For a bottom of 40 the raw y is 39.5 before PixelSnap.Snap adjusts it.
        Dim separatorY = PixelSnap.Snap(headerRectPx.Bottom - 0.5F, 0.5F)
        ' The stroke width follows the value PixelSnap.SafeDpi returns for the given DPI but is
        ' never thinner than 1.
        Using separatorPaint = New SKPaint With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, PixelSnap.SafeDpi(dpi)),
            .StrokeCap = SKStrokeCap.Square,
            .Color = plan.HeaderSeparator
        }
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRectPx, cornerRadiusPx,
                                                         Sub() canvas.DrawLine(headerRectPx.Left, separatorY, headerRectPx.Right, separatorY, separatorPaint))
        End Using
    End Sub

    Private Shared Sub DrawGloss(canvas As SKCanvas,
                                 headerRectPx As SKRect,
                                 baseRectPx As SKRect,
                                 cornerRadiusPx As Single,
                                 sheenColor As SKColor)
        ' The gloss covers the top 42 percent of the header and is at least 1 tall. A 40-pixel
        ' header gives 16.8 before SnapRectHalf adjusts the rectangle.
        Dim glossHeight = Math.Max(1.0F, headerRectPx.Height * 0.42F)
        Dim glossRect = PixelSnap.SnapRectHalf(New SKRect(headerRectPx.Left, headerRectPx.Top, headerRectPx.Right, headerRectPx.Top + glossHeight))
        Dim sheen = sheenColor
        ' The sheen fades from its full alpha to 35 percent of it at 0.55, then to transparent. A
        ' sheen alpha of 100 gives a middle alpha of CInt(35.0), which is 35.
        Using shader = SKShader.CreateLinearGradient(
            New SKPoint(glossRect.Left, glossRect.Top),
            New SKPoint(glossRect.Left, glossRect.Bottom),
            {sheen, sheen.WithAlpha(CByte(Math.Max(0, CInt(sheen.Alpha * 0.35F)))), SKColors.Transparent},
            {0.0F, 0.55F, 1.0F},
            SKShaderTileMode.Clamp)

            Using glossPaint = New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader,
                .BlendMode = SKBlendMode.SoftLight
            }
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRectPx, cornerRadiusPx,
                                                             Sub() canvas.DrawRect(glossRect, glossPaint))
            End Using
        End Using
    End Sub
End Class
End Namespace
