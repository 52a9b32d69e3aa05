Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Paints the body and the top lift of a surface frame from their specs. Inset and height
    ''' values of the lift are in DIP and are scaled by dpi here.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFrameBodyMaterialRenderer

        ''' <summary>
        ''' The class has only shared members and cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Three-stop vertical body, then the material wash, then the cold tint fading out from
        ''' the top.
        ''' </summary>
        Friend Shared Sub DrawBody(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single, body As DRAVOLIOSurfaceFrameBodySpec)
            ' A rect of 1 px or less in either dimension draws nothing and creates no paints.
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' One rounded rect is shared by all three layers so that their edges coincide exactly.
            Dim rr As SKRoundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(rect, radius)

            ' The gradient is skipped only when all three stops are fully transparent. One visible
            ' stop is enough to draw it.
            If body.TopColor.Alpha > 0 OrElse body.MidColor.Alpha > 0 OrElse body.BottomColor.Alpha > 0 Then
                ' The gradient runs top to bottom along the vertical centre line. The stops at 0,
                ' 0.5 and 1 put the mid colour at half height, and Clamp holds the end colours
                ' past the ends.
                Using shader = SKShader.CreateLinearGradient(
                    New SKPoint(rect.MidX, rect.Top),
                    New SKPoint(rect.MidX, rect.Bottom),
                    New SKColor() {body.TopColor, body.MidColor, body.BottomColor},
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Shader = shader}
                        canvas.DrawRoundRect(rr, p)
                    End Using
                End Using
            End If

            ' The wash is a flat fill painted over the gradient, so its alpha alone sets how
            ' strongly it tints the body.
            If body.WashColor.Alpha > 0 Then
                Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = body.WashColor}
                    canvas.DrawRoundRect(rr, p)
                End Using
            End If

            ' The tint needs both the DrawColdTint flag and a non-zero alpha.
            If body.DrawColdTint AndAlso body.ColdTintAlpha > 0 Then
                Dim tint As SKColor = body.ColdTintColor.WithAlpha(body.ColdTintAlpha)
                ' For example, ColdTintAlpha 90 gives alpha 90 at the top, 90 \ 3 = 30 at 55% of
                ' the height and 0 at the bottom. An alpha of 2 already reaches 0 at the middle
                ' stop.
                Using shader = SKShader.CreateLinearGradient(
                    New SKPoint(rect.MidX, rect.Top),
                    New SKPoint(rect.MidX, rect.Bottom),
                    New SKColor() {tint, tint.WithAlpha(CByte(body.ColdTintAlpha \ 3)), tint.WithAlpha(0)},
                    New Single() {0.0F, 0.55F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Shader = shader}
                        canvas.DrawRoundRect(rr, p)
                    End Using
                End Using
            End If
        End Sub

        ''' <summary>
        ''' A soft light band under the top edge, inset on the sides and from the top. A height of
        ''' 0 lets the band cover the upper 42% of the surface.
        ''' </summary>
        Friend Shared Sub DrawLift(canvas As SKCanvas, rect As SKRect, radius As Single, dpi As Single, lift As DRAVOLIOSurfaceFrameLiftSpec)
            ' The checks run from cheapest to costliest. The third stop is always MidColor at
            ' alpha 0, so when the top and mid stops are both transparent the band would be
            ' invisible.
            If canvas Is Nothing OrElse Not lift.Draw Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            If lift.TopColor.Alpha = 0 AndAlso lift.MidColor.Alpha = 0 Then Return

            ' A NaN, zero or negative dpi falls back to a scale of 1.
            Dim scale As Single = If(Single.IsNaN(dpi) OrElse dpi <= 0.0F, 1.0F, dpi)
            Dim insetX As Single = Math.Max(0.0F, lift.InsetXPx) * scale
            Dim insetTop As Single = Math.Max(0.0F, lift.InsetTopPx) * scale
            ' For example, HeightPx 10 at dpi 1.5 gives a 15 px band. HeightPx 0 on a 200 px tall
            ' rect gives 84 px, which is not scaled because it already comes from pixels.
            Dim height As Single = If(lift.HeightPx > 0.0F, lift.HeightPx * scale, rect.Height * 0.42F)

            ' The band bottom is clamped to the rect bottom. For example, a rect from 0 to 200
            ' with InsetXPx 8 at dpi 1.5 gives a band from 12 to 188.
            Dim band As New SKRect(rect.Left + insetX, rect.Top + insetTop, rect.Right - insetX, Math.Min(rect.Bottom, rect.Top + insetTop + height))
            ' If the side insets add up to the rect width or more, the band width drops to 1 px or
            ' less and nothing is drawn.
            If band.Width <= 1.0F OrElse band.Height <= 0.5F Then Return

            ' The save and the restore in Finally keep the clip from reaching the caller's later
            ' drawing, even if drawing throws.
            Dim saveCount As Integer = canvas.Save()
            Try
                ' An antialiased clip to the surface's rounded rect stops the band from spilling
                ' past the rounded corners.
                canvas.ClipRoundRect(DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(rect, radius), SKClipOperation.Intersect, True)
                Using shader = SKShader.CreateLinearGradient(
                    New SKPoint(band.MidX, band.Top),
                    New SKPoint(band.MidX, band.Bottom),
                    New SKColor() {lift.TopColor, lift.MidColor, lift.MidColor.WithAlpha(0)},
                    New Single() {0.0F, 0.45F, 1.0F},
                    SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Shader = shader}
                        ' The band radius shrinks by the side inset so its corners follow the
                        ' outer ones. For example, radius 12 with a 12 px inset gives square
                        ' corners.
                        Dim bandRadius As Single = Math.Max(0.0F, radius - insetX)
                        canvas.DrawRoundRect(band, bandRadius, bandRadius, p)
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

    End Class

End Namespace
