' Paints a layered rounded-rectangle border onto a SkiaSharp canvas from a
' DRAVOLIOSurfaceFrameBorderSpec. Draw sanitises dpi and radius, snaps the base rectangle through
' DRAVOLIOSurfaceInteractionRing, then paints up to four layers in a fixed order: a blurred glow,
' the outer stroke, an inset inner stroke and an inset hairline. Each layer is skipped when its
' flag is off or its colour is fully transparent. The inset layers share InsetRect and
' ResolveInsetRadius to shrink both the rectangle and the corner radius by the same amount.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Values

Namespace Rendering

    Friend NotInheritable Class DRAVOLIOSurfaceFrameBorderPainter
        Implements IDisposable

        ''' <summary>
        ''' This is the only state: Dispose sets it and Draw checks it, so a disposed painter
        ''' silently draws nothing.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub Draw(canvas As SKCanvas, baseRect As SKRect, baseRadiusPx As Single, dpi As Single, spec As DRAVOLIOSurfaceFrameBorderSpec)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If baseRect.Width <= 1 OrElse baseRect.Height <= 1 Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            baseRadiusPx = PixelSnap.SafeRadius(baseRadiusPx)

            Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' The size check is repeated below because the snapped rectangle may differ from
            ' baseRect.
            Dim borderRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(baseRect, metrics)

            If borderRect.Width <= 1 OrElse borderRect.Height <= 1 Then Exit Sub

            ' The glow is painted first so the strokes that follow land on top of it.
            If spec.DrawGlow AndAlso spec.GlowAlpha > 0 AndAlso spec.GlowColor.Alpha > 0 Then
                DrawGlow(canvas, borderRect, baseRadiusPx, dpi, spec)
            End If

            If spec.DrawOuter AndAlso spec.OuterColor.Alpha > 0 Then
                DrawStroke(canvas, borderRect, baseRadiusPx, System.Math.Max(1.0F, spec.OuterStrokePx), spec.OuterColor)
            End If

            If spec.DrawInner AndAlso spec.InnerColor.Alpha > 0 Then
                ' The inset is floored at 0.5px. For example, an InnerInsetPx of 0 gives 0.5,
                ' turning a 100x40 border rect into 99x39.
                Dim insetPx As Single = System.Math.Max(0.5F, spec.InnerInsetPx)
                Dim innerRect = InsetRect(borderRect, insetPx)
                If innerRect.Width > 1 AndAlso innerRect.Height > 1 Then
                    ' The corner radius shrinks by the inset, but never below 1. For example, base
                    ' 8 with inset 2 gives 6.
                    Dim innerRadius = ResolveInsetRadius(baseRadiusPx, insetPx)
                    DrawStroke(canvas, innerRect, innerRadius, System.Math.Max(1.0F, spec.InnerStrokePx), spec.InnerColor)
                End If
            End If

            If spec.DrawHairline AndAlso spec.HairlineAlpha > 0 AndAlso spec.HairlineColor.Alpha > 0 Then

                ' The hairline inset is the larger of half the inner inset and 0.75 times dpi. For
                ' example, InnerInsetPx 2 at dpi 1.5 gives max(1, 1.125) = 1.125.
                Dim hairlineInset As Single = System.Math.Max(spec.InnerInsetPx * 0.5F, 0.75F * dpi)
                hairlineInset = System.Math.Max(0.5F, hairlineInset)

                Dim hairlineRect = InsetRect(borderRect, hairlineInset)
                If hairlineRect.Width > 1 AndAlso hairlineRect.Height > 1 Then
                    Dim hairlineRadius = ResolveInsetRadius(baseRadiusPx, hairlineInset)
                    ' HairlineAlpha replaces the colour's own alpha, matching how GlowAlpha is
                    ' applied to the glow.
                    Dim hairlineColor = ColorMath.WithAlpha(spec.HairlineColor, spec.HairlineAlpha)
                    DrawStroke(canvas, hairlineRect, hairlineRadius, System.Math.Max(1.0F, spec.HairlineStrokePx), hairlineColor)
                End If

            End If

        End Sub

        Private Shared Sub DrawGlow(canvas As SKCanvas,
                                    rect As SKRect,
                                    radiusPx As Single,
                                    dpi As Single,
                                    spec As DRAVOLIOSurfaceFrameBorderSpec)

            If canvas Is Nothing Then Exit Sub
            If rect.Width <= 1 OrElse rect.Height <= 1 Then Exit Sub

            ' The glow inset scales with dpi and is floored at 0.5: dpi 1 gives 0.5, dpi 2 gives
            ' 0.7.
            Dim glowInsetPx As Single = System.Math.Max(0.5F, 0.35F * dpi)
            Dim glowRect = InsetRect(rect, glowInsetPx)

            If glowRect.Width <= 1 OrElse glowRect.Height <= 1 Then Exit Sub

            Dim glowRadius = ResolveInsetRadius(radiusPx, glowInsetPx)
            Dim glowColor = ColorMath.WithAlpha(spec.GlowColor, spec.GlowAlpha)

            Using p As New SKPaint With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = System.Math.Max(0.5F, spec.GlowStrokePx),
            .Color = glowColor
        }
                ' A blur filter is created only for a sigma above 0.01. Otherwise the filter is
                ' Nothing, which VB's Using accepts without calling Dispose.
                Using blur As SKImageFilter = If(spec.GlowBlurSigmaPx > 0.01F, SKImageFilter.CreateBlur(spec.GlowBlurSigmaPx, spec.GlowBlurSigmaPx), Nothing)
                    p.ImageFilter = blur
                    canvas.DrawRoundRect(glowRect, glowRadius, glowRadius, p)
                End Using
            End Using

        End Sub

        Private Shared Sub DrawStroke(canvas As SKCanvas,
                                      rect As SKRect,
                                      radiusPx As Single,
                                      strokePx As Single,
                                      color As SKColor)

            If canvas Is Nothing Then Exit Sub
            ' These checks repeat the caller's so that DrawStroke can be called on its own.
            If rect.Width <= 1 OrElse rect.Height <= 1 OrElse color.Alpha = 0 Then Exit Sub

            Using p As New SKPaint With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = System.Math.Max(0.5F, strokePx),
            .Color = color
        }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, p)
            End Using

        End Sub

        ''' <summary>
        ''' The inset is not clamped. An inset over half the width or height yields a negative size,
        ''' which callers reject through their greater-than-1 checks.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, inset As Single) As SKRect
            Return New SKRect(r.Left + inset, r.Top + inset, r.Right - inset, r.Bottom - inset)
        End Function

        Private Shared Function ResolveInsetRadius(baseRadiusPx As Single, insetPx As Single) As Single
            Return PixelSnap.SafeRadius(System.Math.Max(1.0F, baseRadiusPx - insetPx))
        End Function

#Region "IDisposable"
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls are no-ops, and no drawing resources are held between calls.
            If Me._disposed Then Exit Sub
            Me._disposed = True
        End Sub
#End Region

    End Class

End Namespace
