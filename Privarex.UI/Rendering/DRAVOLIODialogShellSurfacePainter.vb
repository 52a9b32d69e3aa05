' Paints a rounded dialog frame onto a SkiaSharp canvas as a stack of layers. Draw checks its
' input, snaps the rectangle and converts the corner radius from DIPs to pixels. It then draws a
' drop shadow through the shadow painter it owns, followed by five shared layer methods in a fixed
' order: base fill, Screen bloom, SoftLight wash, Multiply settle and strokes. Each later layer
' blends over what the earlier ones left, so the order shapes the final look. Dispose releases the
' shadow painter, and Draw does nothing after that.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Rendering
    ''' <summary>
    ''' Dialog shell surface: soft shadow, tonal glass fill, faint top bloom,
    ''' inner wash, bottom settle and borders.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODialogShellSurfacePainter : Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose; Draw checks it so it never reaches the released shadow painter.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Created in the constructor and owned by this instance; Dispose releases it.
        ''' </summary>
        Private ReadOnly _shadow As DRAVOLIOShadowPainter

        Public Sub New()
            _shadow = New Rendering.DRAVOLIOShadowPainter()
        End Sub

        ''' <summary>
        ''' The corner radius becomes pixels as cornerRadiusDip * dpi, with a floor of 4. For
        ''' example, 11 at dpi 1.5 gives 16.5, and 11 at dpi 0.25 gives 2.75, which is raised to 4.
        ''' The same snapped rectangle and radius are passed to every layer so their edges line up.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single,
                        Optional cornerRadiusDip As Single = 11F)
            If _disposed OrElse canvas Is Nothing Then Return
            ' Rectangles of 1px or less in either direction are skipped, because the wash and
            ' borders inset by a further pixel on each side.
            If rectPx.IsEmpty OrElse rectPx.Width <= 1F OrElse rectPx.Height <= 1F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            ' Snapping happens before any geometry is derived, so the shadow, fill and strokes all
            ' use the same edges.
            rectPx = PixelSnap.SnapRectHalf(rectPx)
            Dim r As Single = Math.Max(4F, cornerRadiusDip * dpi)

            ' The shadow box keeps the body's width but is shifted down: its top moves 1 DIP and
            ' its bottom 2.5 DIPs. At dpi 2 that is 2px and 5px, so the shadow shows mostly below
            ' the dialog. Its radius is 1 DIP larger than the body's.
            Dim softShadowRect As New SKRect(
                rectPx.Left,
                rectPx.Top + 1F * dpi,
                rectPx.Right,
                rectPx.Bottom + 2.5F * dpi)
            _shadow.DrawShadow(canvas, softShadowRect, r + 1F * dpi, dpi, New SKColor(10, 20, 32),
                                DRAVOLIOAmbientSurfaceShadowProfiles.ResolveCoolDialogShell())

            ' The base fill must come first, because the Screen, SoftLight and Multiply layers
            ' that follow blend against it. The borders go last so the strokes stay on top of
            ' every fill.
            DrawBaseBody(canvas, rectPx, r)
            DrawTopBloom(canvas, rectPx, r, dpi)
            DrawInnerWash(canvas, rectPx, r)
            DrawBottomSettle(canvas, rectPx, r)
            DrawBorders(canvas, rectPx, r, dpi)
        End Sub

        ''' <summary>
        ''' Fills the body with a vertical gradient whose alpha drops from 210 at the top to 200 at
        ''' the bottom. The fill stays slightly translucent, so whatever lies under the dialog shows
        ''' faintly through it.
        ''' </summary>
        Private Shared Sub DrawBaseBody(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            Dim topLight As New SKColor(245, 250, 255, 210)
            Dim btmLight As New SKColor(230, 240, 250, 200)
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(rectPx.Left, rectPx.Top),
                New SKPoint(rectPx.Left, rectPx.Bottom),
                New SKColor() {topLight, btmLight},
                New Single() {0F, 1F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawTopBloom(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' The bloom band is 10 DIPs tall or 18% of the height, whichever is larger. For
            ' example, a 300px shell at dpi 1 gets 54px, while a 40px shell gets the 10px minimum.
            Dim bloomH As Single = Math.Max(10F * dpi, rectPx.Height * 0.18F)
            Dim bloomRect As New SKRect(rectPx.Left, rectPx.Top,
                                        rectPx.Right, rectPx.Top + bloomH)
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(bloomRect.Left, bloomRect.Top),
                New SKPoint(bloomRect.Left, bloomRect.Bottom),
                New SKColor() {New SKColor(255, 255, 255, 70),
                               New SKColor(255, 255, 255, 12),
                               SKColors.Transparent},
                New Single() {0F, 0.35F, 1F},
                SKShaderTileMode.Clamp)
                ' Screen blending can only lighten the body. The gradient reaches full
                ' transparency at the bottom of the band, so the bloom leaves no hard lower edge.
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader,
                    .BlendMode = SKBlendMode.Screen
                }
                    ' bloomRect has square corners, so it is clipped to the rounded shell to keep
                    ' it off the corner cutouts. Restore must pair with Save, or the clip would
                    ' carry over into the layers drawn after this one.
                    canvas.Save()
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx),
                                         SKClipOperation.Intersect, True)
                    canvas.DrawRect(bloomRect, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The wash is inset by a fixed 1px, not scaled by dpi. Its radius is reduced by the same
        ''' amount and floored at 0, so it follows the outer curve. It uses SoftLight blending to
        ''' shift tone gently over the base.
        ''' </summary>
        Private Shared Sub DrawInnerWash(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            Dim inner As SKRect = InsetRect(rectPx, 1F, 1F)
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(inner.Left, inner.Top),
                New SKPoint(inner.Left, inner.Bottom),
                New SKColor() {New SKColor(250, 252, 255, 40),
                               New SKColor(230, 240, 250, 20),
                               New SKColor(215, 228, 240, 12)},
                New Single() {0F, 0.55F, 1F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader,
                    .BlendMode = SKBlendMode.SoftLight
                }
                    canvas.DrawRoundRect(inner, Math.Max(0F, radiusPx - 1F),
                                         Math.Max(0F, radiusPx - 1F), paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawBottomSettle(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' The band covers the lower 40% of the shell. For a 200px-tall shell at top 0, it
            ' spans 120 to 200. It starts transparent, so Multiply darkening builds up with no
            ' visible seam at the top of the band.
            Dim band As New SKRect(rectPx.Left, rectPx.Top + rectPx.Height * 0.6F,
                                   rectPx.Right, rectPx.Bottom)
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(band.Left, band.Top),
                New SKPoint(band.Left, band.Bottom),
                New SKColor() {SKColors.Transparent,
                               New SKColor(160, 180, 200, 18),
                               New SKColor(130, 150, 170, 22)},
                New Single() {0F, 0.55F, 1F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader,
                    .BlendMode = SKBlendMode.Multiply
                }
                    canvas.Save()
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx),
                                         SKClipOperation.Intersect, True)
                    canvas.DrawRect(band, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws three strokes in order over the finished body: an outer border, a 1px-inset white
        ''' edge, and a short gradient highlight along the top.
        ''' </summary>
        Private Shared Sub DrawBorders(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' Outer border + faint inner edge + tiny top highlight.
            Dim strokeW As Single = Math.Max(1F, 1F * dpi)
            Using outerPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeW,
                .Color = New SKColor(150, 165, 185, 130)
            }
                canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, outerPaint)
            End Using

            ' Faint inner white edge (1px inset)
            Dim innerRect As SKRect = InsetRect(rectPx, 1F, 1F)
            Using innerPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1F, 1F * dpi),
                .Color = New SKColor(255, 255, 255, 90)
            }
                canvas.DrawRoundRect(innerRect, Math.Max(0F, radiusPx - 1F),
                                     Math.Max(0F, radiusPx - 1F), innerPaint)
            End Using

            ' Tiny top highlight line, clipped to the rounded shell
            Dim highlightRect As New SKRect(rectPx.Left + 1F, rectPx.Top + 1F,
                                            rectPx.Right - 1F, rectPx.Top + Math.Max(2F, 2F * dpi))
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(highlightRect.Left, highlightRect.Top),
                New SKPoint(highlightRect.Left, highlightRect.Bottom),
                New SKColor() {New SKColor(255, 255, 255, 80),
                               New SKColor(255, 255, 255, 18)},
                New Single() {0F, 1F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.Save()
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx),
                                         SKClipOperation.Intersect, True)
                    canvas.DrawRect(highlightRect, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Moves each side inward by dx or dy. Both the wash and the inner border use it with 1px.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, dx As Single, dy As Single) As SKRect
            Return New SKRect(r.Left + dx, r.Top + dy, r.Right - dx, r.Bottom - dy)
        End Function

        ''' <summary>
        ''' Repeated calls do nothing; only the first call releases the shadow painter.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            SafeDisposeShadow(_shadow)
        End Sub

        ''' <summary>
        ''' Any exception thrown while disposing is passed to SwallowRenderFallback instead of
        ''' propagating, so Dispose always returns normally.
        ''' </summary>
        Private Shared Sub SafeDisposeShadow(shadow As DRAVOLIOShadowPainter)
            If shadow Is Nothing Then Return
            Try
                shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(SafeDisposeShadow))
            End Try
        End Sub

    End Class

End Namespace
