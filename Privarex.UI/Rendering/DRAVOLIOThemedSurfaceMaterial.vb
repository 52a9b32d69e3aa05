Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' The registered surface materials that follow the theme: a three-stop vertical body from the
    ''' material palette, a soft top glow and an inner line. Crystal ice uses the crystal-ice body.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemedSurfaceMaterial
        Implements IMASSurfaceMaterial

        ''' <summary>
        ''' Holds the trimmed, never-null id. It selects the palette and whether the crystal-ice
        ''' body is drawn.
        ''' </summary>
        Private ReadOnly _id As String

        Friend Sub New(id As String)
            ' Null becomes empty and surrounding whitespace is removed, so "
            ' surface.material.crystal-ice " still takes the crystal-ice branch.
            _id = If(id, String.Empty).Trim()
        End Sub

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return _id
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            ' A null canvas or context draws nothing.
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim r As SKRect = context.BoundsPx
            ' Surfaces half a pixel or less in either dimension are skipped.
            If r.Width <= 0.5F OrElse r.Height <= 0.5F Then Return

            ' The palette is resolved on every draw from the id and context, so a theme change
            ' shows on the next draw.
            Dim palette As DRAVOLIOSurfaceMaterialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(_id, context)
            Dim dpi As Single = context.Dpi
            ' The same rounded rectangle shapes the body fill and the glow clip.
            Dim rr As SKRoundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(r, context.CornerRadiusPx)

            ' The comparison ignores case. The crystal-ice branch skips the gradient and glow
            ' below, but still gets the inner line drawn after this block.
            If String.Equals(_id, "surface.material.crystal-ice", StringComparison.OrdinalIgnoreCase) Then
                ' Passes the X radius of the first corner of the rounded rectangle as the single
                ' corner radius.
                DRAVOLIOCrystalIceSurfacePainter.DrawCrystalIceMaterialBody(canvas, r, rr.Radii(0).X, dpi, palette.Top, palette.Mid, palette.Bottom, palette.Glow)
            Else
                ' The middle stop sits at 0.52, just below the center. For a surface 100 px tall
                ' with its top at 0, Mid falls at y = 52.
                Using shader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {palette.Top, palette.Mid, palette.Bottom},
                    New Single() {0.0F, 0.52F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Shader = shader}
                        canvas.DrawRoundRect(rr, p)
                    End Using
                End Using

                ' The glow fades out over the upper 40% of the surface.
                If palette.Glow.Alpha > 0 Then
                    ' For a surface from y = 10 with height 200, the glow spans y = 10 to 90.
                    Dim glowBottom As Single = r.Top + (r.Height * 0.4F)
                    ' Saving first lets the rounded clip apply only to the glow. RestoreToCount in
                    ' Finally removes the clip even if drawing throws, so later drawing on this
                    ' canvas is not clipped.
                    Dim saveCount As Integer = canvas.Save()
                    Try
                        ' The glow is a plain rectangle; the clip trims it to the rounded corners.
                        canvas.ClipRoundRect(rr, SKClipOperation.Intersect, True)
                        ' Passing Nothing for positions spreads the two colors evenly from the top
                        ' to glowBottom, fading from the glow color to fully transparent.
                        Using shader = SKShader.CreateLinearGradient(
                            New SKPoint(r.Left, r.Top),
                            New SKPoint(r.Left, glowBottom),
                            New SKColor() {palette.Glow, palette.Glow.WithAlpha(0)},
                            Nothing,
                            SKShaderTileMode.Clamp)
                            Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = shader}
                                canvas.DrawRect(New SKRect(r.Left, r.Top, r.Right, glowBottom), p)
                            End Using
                        End Using
                    Finally
                        canvas.RestoreToCount(saveCount)
                    End Try
                End If
            End If

            If palette.Line.Alpha > 0 Then
                ' The stroke is at least 1 and otherwise equals context.Dpi.
                Dim stroke As Single = Math.Max(1.0F, dpi)
                ' Insetting by half the stroke keeps the whole stroke inside the bounds. With
                ' stroke 2, a 100×40 rectangle becomes 98×38, starting 1 px in.
                Dim inner As SKRect = SKRect.Inflate(r, -stroke / 2.0F, -stroke / 2.0F)
                Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = stroke, .Color = palette.Line}
                    ' The corner radius shrinks by half the stroke, never below 0, so the line
                    ' runs parallel to the outer curve. For example, radius 8 with stroke 2 gives
                    ' 7.
                    canvas.DrawRoundRect(DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(inner, Math.Max(0.0F, context.CornerRadiusPx - (stroke / 2.0F))), p)
                End Using
            End If
        End Sub

    End Class

End Namespace
