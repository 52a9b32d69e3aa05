' Draws the border layer of a card frame in one of two ways, chosen by the visual style. Secondary
' delegates to a DRAVOLIOSurfaceFrameBorderPainter with a Level6 spec resolved from the theme
' context and scaled by dpi. Every other style resolves a palette and strokes two rounded
' rectangles itself: a tinted outer ring, then an inset inner ring whose gradient fades from top
' to transparent at the bottom. The two SKPaint objects and the border painter are created once
' and reused by every Draw call until Dispose releases them. After Dispose, Draw does nothing.
Option Strict On
Option Explicit On

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Values
Imports Privarex.UI.Theming
Imports Privarex.UI.General


Namespace Rendering


    ''' <summary>Paints premium DRAVOLIO card surfaces with cached disposable Skia resources.</summary>
    Friend NotInheritable Class DRAVOLIOPremiumCardFramePainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose and checked first in Draw, so a disposed painter never touches its
        ''' released paints.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Cached paint whose stroke properties are reassigned before each use. Its only state
        ''' between calls is whatever the last draw left.
        ''' </summary>
        Private ReadOnly _strokeOuter As New SkiaSharp.SKPaint() With {
            .IsAntialias = True,
            .Style = SkiaSharp.SKPaintStyle.Stroke
        }

        Private ReadOnly _strokeInner As New SkiaSharp.SKPaint() With {
            .IsAntialias = True,
            .Style = SkiaSharp.SKPaintStyle.Stroke
        }

        Private ReadOnly _frameBorder As New DRAVOLIOSurfaceFrameBorderPainter()

        Public Sub New()
        End Sub

        ''' <summary>Draws premium card frame and directional border treatment.</summary>
        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        ctx As DRAVOLIOThemeContext,
                        baseRect As SkiaSharp.SKRect,
                        radius As Single,
                        dpi As Single,
                        visualStyle As DRAVOLIOCardVisualStyle)

            If _disposed Then Return
            If canvas Is Nothing Then Return
            ' Rectangles of 1 px or less in either dimension draw nothing.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The palette is resolved only in the non-Secondary branch, because the Secondary
            ' border path reads its colors from the resolved border spec.
            Dim pal As DRAVOLIOCardSurfaceVisualPalette
            If visualStyle = DRAVOLIOCardVisualStyle.Secondary Then
                Dim secondaryBorder As DRAVOLIOSurfaceFrameBorderSpec = DRAVOLIOCardSecondaryFrameBorderResolver.Resolve(ctx, DRAVOLIOSurfaceFrameStrength.Level6)
                ' The resolved spec is passed through ScaleBorderSpec, which multiplies stroke
                ' widths, inset and blur by dpi, before the border painter uses it.
                secondaryBorder = DRAVOLIOSurfaceFramePainter.ScaleBorderSpec(secondaryBorder, dpi)
                _frameBorder.Draw(canvas, baseRect, radius, dpi, secondaryBorder)
            Else
                pal = DRAVOLIOCardSurfaceVisualPaletteResolver.Resolve(ctx, visualStyle)
                DrawDefaultBorderHierarchy(canvas, baseRect, radius, dpi, pal)
            End If
        End Sub


        Private Sub DrawDefaultBorderHierarchy(canvas As SkiaSharp.SKCanvas,
                                               baseRect As SkiaSharp.SKRect,
                                               radius As Single,
                                               dpi As Single,
                                               pal As DRAVOLIOCardSurfaceVisualPalette)

            If canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            ' The acrylic intensity profile for the Card family provides the outer and inner
            ' border strengths used below.
            Dim family As Values.CommonEnums.SurfaceFamily = Values.CommonEnums.SurfaceFamily.Card
            Dim mediumProfile As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
            mediumProfile = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(family)

            Dim outerInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 0.0F, Math.Max(1.05F * dpi, 1.0F))

            If outerInfo.HasValue Then
                ' Strength is clamped to 0..1, so the outer alpha runs from 22 to 48. A strength
                ' of 0.5 gives 22 + 13 = 35.
                Dim outerStrength As Single = Math.Max(0.0F, Math.Min(1.0F, mediumProfile.OuterBorderStrength))
                ' Blends the palette's outer border color with the cold tint at factor 0.16 before
                ' the alpha is applied.
                Dim outerColor As SkiaSharp.SKColor = ColorMath.Mix(pal.BorderOuter, pal.ColdTint, 0.16F)
                Dim outerAlpha As Integer = CInt(22.0F + outerStrength * 26.0F)
                If outerAlpha < 0 Then outerAlpha = 0
                If outerAlpha > 255 Then outerAlpha = 255

                ' Every stroke property is set again here, so settings from earlier calls cannot
                ' carry over into this draw.
                _strokeOuter.IsAntialias = True
                _strokeOuter.IsDither = False
                _strokeOuter.Style = SkiaSharp.SKPaintStyle.Stroke
                _strokeOuter.StrokeJoin = SkiaSharp.SKStrokeJoin.Round
                _strokeOuter.StrokeCap = SkiaSharp.SKStrokeCap.Round
                _strokeOuter.StrokeWidth = outerInfo.StrokeWidth
                _strokeOuter.Color = ColorMath.WithAlpha(outerColor, CByte(outerAlpha))
                canvas.DrawRoundRect(outerInfo.Rect, outerInfo.Radius, outerInfo.Radius, _strokeOuter)
            End If

            Dim innerInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 1.0F * dpi, Math.Max(0.8F, 0.72F * dpi))

            If innerInfo.HasValue Then
                Dim innerTint As SkiaSharp.SKColor = ColorMath.Mix(pal.SurfaceTop, pal.Sheen, 0.24F)
                Dim innerMid As SkiaSharp.SKColor = ColorMath.Mix(pal.SurfaceMid, pal.BorderInner, 0.18F)
                ' innerStrength is 0.72 plus 0.56 times the profile value and is not bounded here,
                ' so both alphas are clamped to 0..255. A profile value of 0.5 gives 1.0, which
                ' yields alpha 28 at the top and 10 at the midpoint.
                Dim innerStrength As Single = 0.72F + (mediumProfile.InnerBorderStrength * 0.56F)
                Dim innerAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(28.0F * innerStrength))))
                Dim innerMidAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(10.0F * innerStrength))))

                ' Vertical gradient over the inner ring: tint at the top, mid color at 38% of the
                ' height, transparent at the bottom. The shader is disposed when the Using block
                ' ends.
                Using borderInnerShader As SkiaSharp.SKShader =
                    SkiaSharp.SKShader.CreateLinearGradient(
                        New SkiaSharp.SKPoint(innerInfo.Rect.Left, innerInfo.Rect.Top),
                        New SkiaSharp.SKPoint(innerInfo.Rect.Left, innerInfo.Rect.Bottom),
                        New SkiaSharp.SKColor() {
                            ColorMath.WithAlpha(innerTint, innerAlpha),
                            ColorMath.WithAlpha(innerMid, innerMidAlpha),
                            SkiaSharp.SKColors.Transparent
                        },
                        New Single() {0.0F, 0.38F, 1.0F},
                        SkiaSharp.SKShaderTileMode.Clamp)

                    _strokeInner.IsAntialias = True
                    _strokeInner.IsDither = False
                    _strokeInner.Style = SkiaSharp.SKPaintStyle.Stroke
                    _strokeInner.StrokeJoin = SkiaSharp.SKStrokeJoin.Round
                    _strokeInner.StrokeCap = SkiaSharp.SKStrokeCap.Round
                    _strokeInner.StrokeWidth = innerInfo.StrokeWidth
                    _strokeInner.Shader = borderInnerShader
                    canvas.DrawRoundRect(innerInfo.Rect, innerInfo.Radius, innerInfo.Radius, _strokeInner)
                    ' Detaches the shader before the Using block disposes it, so the cached paint
                    ' does not keep a reference to a disposed shader.
                    _strokeInner.Shader = Nothing
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly. Each resource is released separately and any exception is
        ''' swallowed, so one failure does not stop the rest from being disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            SafeDispose(_strokeOuter)
            SafeDispose(_strokeInner)

            Try
                _frameBorder.Dispose()
            Catch ex As System.Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        Private Shared Sub SafeDispose(p As SkiaSharp.SKPaint)
            If p Is Nothing Then Return
            Try
                p.Dispose()
            Catch ex As System.Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

    End Class

End Namespace
