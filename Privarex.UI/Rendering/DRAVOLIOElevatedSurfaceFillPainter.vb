' Paints the filled body of card surfaces. DrawElevatedSurfaceFill snaps the rectangle using the
' interaction-ring metrics and gets palettes from a per-instance cache keyed on theme identity. It
' derives three tonal stop colours and then, inside a single rounded clip, draws a base gradient
' (a flatter variant for Secondary cards), a Screen-blended top lift band and a Multiply-blended
' radial bottom anchor. Both the colour derivation and the effect recipe read the Card acrylic
' intensity profile on every call. The instance owns two SKPaint objects, which Dispose releases.
' The cached palettes make each instance stateful, so one instance should not be painted from
' several threads at once.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Rendering
    ''' <summary>
    ''' Neutral-elevation surface fill for card surfaces.
    '''
    ''' Treats the surface as calm architecture, not an asset: an almost-flat
    ''' vertical tonal gradient with a sheen-lifted top, a slightly cold-tinted middle
    ''' and a subtle inner shade toward the bottom, plus a very soft top lift band and
    ''' a soft bottom anchor.
    ''' <para>
    ''' Colors delegate to <see cref="DRAVOLIOCardSurfaceVisualPaletteResolver"/>. This painter
    ''' blends an optional palette-accent tint into the base and adds the sheen / cold-tint /
    ''' inner-shade stops.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOElevatedSurfaceFillPainter
        Implements IDisposable

        ''' <summary>
        ''' Carries the three derived tonal colours from ResolveSurfaceColors to whichever base
        ''' gradient method runs.
        ''' </summary>
        Private Structure ElevatedSurfaceColors
            Friend Top As SKColor
            Friend Mid As SKColor
            Friend Bot As SKColor
        End Structure

        ''' <summary>
        ''' Effect parameters built fresh by ResolveFxRecipe. The byte fields are alpha values
        ''' clamped to 0..255.
        ''' </summary>
        Private Structure ElevatedSurfaceFxRecipe
            Friend LiftAlpha As Byte
            Friend LiftMixT As Single
            Friend LiftHeightRatio As Single
            Friend UseSheen As Boolean
            Friend SheenAlpha As Byte
            Friend SheenHeightMul As Single
            Friend VignetteAlpha As Byte
            Friend VignetteMixT As Single
            Friend VignetteInnerStop As Single
            Friend VignetteRadiusMul As Single
        End Structure

        ''' <summary>
        ''' Reused for every base gradient. Each draw assigns a shader, paints, then sets Shader
        ''' back to Nothing so the paint does not keep a shader that the Using block has already
        ''' disposed.
        ''' </summary>
        Private ReadOnly _fill As SKPaint
        Private ReadOnly _fx As SKPaint

        ' Cached palettes, resolved once per theme identity instead of per paint call.
        Private _palStamp As Integer = -1
        ''' <summary>
        ''' Both palettes are resolved together whenever the theme identity changes, so switching
        ''' visual style afterwards needs no new resolve.
        ''' </summary>
        Private _palDefault As DRAVOLIOCardSurfaceVisualPalette
        Private _palSecondary As DRAVOLIOCardSurfaceVisualPalette
        ' Revalidation extras: stamp alone does not distinguish two themes that
        ' happen to share {Id, Version, ThemeStamp}.
        Private _palThemeRef As IMASAppTheme = Nothing
        Private _palThemeId As String = Nothing
        Private _palThemeVersion As Integer = Integer.MinValue

        ''' <summary>
        ''' Set by the first Dispose call; DrawElevatedSurfaceFill returns at once when it is set.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
            _fill = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
            _fx = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        End Sub

        ''' <summary>
        ''' Repeated calls do nothing; only the first call releases the two paints.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            SafeDispose(_fill)
            SafeDispose(_fx)
        End Sub

        ''' <summary>
        ''' Exceptions from disposal go to SwallowRenderFallback, so one failing paint does not stop
        ''' the other from being released.
        ''' </summary>
        Private Shared Sub SafeDispose(p As SKPaint)
            If p Is Nothing Then Return
            Try
                p.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, NameOf(SafeDispose))
            End Try
        End Sub

        ''' <summary>
        ''' Returns without drawing if the painter is disposed, if canvas or ctx is null, or if the
        ''' rectangle is 1px or less in either direction. dpi and radius are sanitised by PixelSnap
        ''' before use.
        ''' </summary>
        Friend Sub DrawElevatedSurfaceFill(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, r As SKRect, radius As Single,
                                           dpi As Single, visualStyle As DRAVOLIOCardVisualStyle)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If r.Width <= 1F OrElse r.Height <= 1F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' GetMetrics receives -1 for its four trailing arguments. The snapped base rectangle
            ' can be smaller than r, so its size is checked again before painting.
            Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1F, -1F, -1F, -1F)
            Dim baseRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, metrics)
            If baseRect.Width <= 1F OrElse baseRect.Height <= 1F Then Return

            ' The palette and colours are resolved outside the clip callback, so the callback only
            ' draws.
            Dim palette = GetPalette(ctx, visualStyle)
            Dim colors = ResolveSurfaceColors(ctx, palette, visualStyle)
            ' All three layers draw inside this clip. The effect layers paint the whole base
            ' rectangle with gradients that are transparent over most of it, and the clip keeps
            ' every antialiased edge on the same rounded outline.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius,
                Sub()
                    If visualStyle = DRAVOLIOCardVisualStyle.Secondary Then
                        DrawBaseGradientSecondary(canvas, baseRect, radius, dpi, palette, colors)
                    Else
                        DrawBaseGradient(canvas, baseRect, radius, colors)
                    End If
                    DrawTopLiftBandFx(canvas, baseRect, radius, dpi, palette)
                    DrawBottomAnchorFx(canvas, baseRect, radius, dpi, palette)
                End Sub)
        End Sub

        ''' <summary>
        ''' Builds an identity from ctx: ThemeStamp, the theme object, its Id and its Version. A
        ''' missing Id becomes an empty string, so a null Id and an empty Id count as equal. If the
        ''' theme is null, _palThemeRef stays Nothing, and the first test then forces a fresh
        ''' resolve on every call. For example, the same theme object with its stamp changing from 4
        ''' to 5 re-resolves both palettes.
        ''' </summary>
        Private Function GetPalette(ctx As DRAVOLIOThemeContext, visualStyle As DRAVOLIOCardVisualStyle) As DRAVOLIOCardSurfaceVisualPalette
            Dim stamp As Integer = Integer.MinValue
            Dim theme As IMASAppTheme = Nothing
            Dim themeId As String = Nothing
            Dim themeVersion As Integer = Integer.MinValue
            If ctx IsNot Nothing Then
                stamp = ctx.ThemeStamp
                theme = ctx.Theme
                If theme IsNot Nothing Then
                    themeId = If(theme.Id, String.Empty)
                    themeVersion = theme.Version
                End If
            End If
            ' Revalidate on full theme identity — stamp alone is not enough across themes.
            If _palThemeRef Is Nothing OrElse Not ReferenceEquals(_palThemeRef, theme) _
                OrElse _palStamp <> stamp _
                OrElse Not String.Equals(_palThemeId, themeId, StringComparison.Ordinal) _
                OrElse _palThemeVersion <> themeVersion Then
                _palDefault = ResolvePalette(ctx, DRAVOLIOCardVisualStyle.Default)
                _palSecondary = ResolvePalette(ctx, DRAVOLIOCardVisualStyle.Secondary)
                _palStamp = stamp
                _palThemeRef = theme
                _palThemeId = themeId
                _palThemeVersion = themeVersion
            End If
            ' Secondary takes the secondary palette; every other style falls back to the default
            ' one.
            If visualStyle = DRAVOLIOCardVisualStyle.Secondary Then
                Return _palSecondary
            End If
            Return _palDefault
        End Function

        ''' <summary>
        ''' Forwards to the shared palette resolver; GetPalette is the only caller and calls it once
        ''' per style.
        ''' </summary>
        Private Shared Function ResolvePalette(ctx As DRAVOLIOThemeContext, visualStyle As DRAVOLIOCardVisualStyle) As Rendering.DRAVOLIOCardSurfaceVisualPalette
            Return Rendering.DRAVOLIOCardSurfaceVisualPaletteResolver.Resolve(ctx, visualStyle)
        End Function

        ''' <summary>
        ''' Starts from the palette's three surface colours and optionally tints them with the
        ''' accent. Each band is then mixed a small fraction toward a pre-mixed target: sheen for
        ''' the top, cold tint for the middle, inner shade for the bottom.
        ''' </summary>
        Private Shared Function ResolveSurfaceColors(ctx As DRAVOLIOThemeContext,
                                                     p As DRAVOLIOCardSurfaceVisualPalette,
                                                     visualStyle As DRAVOLIOCardVisualStyle) As ElevatedSurfaceColors
            ' ctx/visualStyle intentionally unused once the shared palette resolver
            ' took over. Signature kept so the call sites do not churn.
            Dim intensity = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(CommonEnums.SurfaceFamily.Card)

            ' Subtle tonal bands: top takes a faint sheen emphasis, middle a faint cold
            ' tint, bottom a gentle inner shade. The interpolation is monotonic so
            ' readability is preserved on every theme.
            Dim top As SKColor = p.SurfaceTop
            Dim mid As SKColor = p.SurfaceMid
            Dim bot As SKColor = p.SurfaceBot

            ' Standard card shell stays neutral; palette accents are reserved for
            ' explicit visual variants.
            If p.AccentTopT > 0F OrElse p.AccentMidT > 0F OrElse p.AccentBotT > 0F Then
                Dim tint As SKColor = p.AccentTint
                If tint.Alpha <> 0 OrElse tint.Red <> 0 OrElse tint.Green <> 0 OrElse tint.Blue <> 0 Then
                    top = ColorMath.Mix(top, tint, p.AccentTopT)
                    mid = ColorMath.Mix(mid, tint, p.AccentMidT)
                    bot = ColorMath.Mix(bot, tint, p.AccentBotT)
                End If
            End If

            Dim coolTopSheen As SKColor = ColorMath.Mix(top, p.Sheen, 0.34F)
            Dim coldMidGlow As SKColor = ColorMath.Mix(mid, p.ColdTint, 0.14F)
            Dim innerBottomGlow As SKColor = ColorMath.Mix(bot, p.InnerShade, 0.1F)

            ' The fractions grow with intensity. liftMix runs from 0.075 at TopBandEmphasis 0 to
            ' 0.11 at 1. bottomMix runs from 0.065 at BottomAnchorStrength 0 to 0.105 at 1. So the
            ' top moves only a few percent toward the sheen.
            Dim liftMix = 0.075F + intensity.TopBandEmphasis * 0.035F
            Dim coldMidMix = 0.03F + intensity.TopBandEmphasis * 0.015F
            Dim bottomMix = 0.065F + intensity.BottomAnchorStrength * 0.04F
            top = ColorMath.Mix(top, coolTopSheen, liftMix)
            mid = ColorMath.Mix(mid, coldMidGlow, coldMidMix)
            bot = ColorMath.Mix(bot, innerBottomGlow, bottomMix)

            Return New ElevatedSurfaceColors With {
                .Top = top,
                .Mid = mid,
                .Bot = bot
            }
        End Function

        ''' <summary>
        ''' The first stop is not colors.Top itself but 12% of the way toward Mid. The gradient
        ''' holds near the top tone until 0.12, reaches Mid at 0.46, then eases to Bot by the
        ''' bottom. BlendMode is reset to SrcOver because _fill is shared.
        ''' </summary>
        Private Sub DrawBaseGradient(canvas As SKCanvas, r As SKRect, radius As Single, colors As ElevatedSurfaceColors)
            ' Subtle tonal movement without strong brightness shifts.
            Dim t0 As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.12F)
            Dim t1 As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.28F)
            Dim t3 As SKColor = ColorMath.Mix(colors.Mid, colors.Bot, 0.22F)

            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top), New SKPoint(r.Left, r.Bottom),
                New SKColor() {t0, t1, colors.Mid, t3, colors.Bot},
                New Single() {0F, 0.12F, 0.46F, 0.8F, 1F},
                SKShaderTileMode.Clamp)
                _fill.Shader = shader
                _fill.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(r, radius, radius, _fill)
                _fill.Shader = Nothing
            End Using
        End Sub

        ''' <summary>
        ''' Flatter than the default gradient: the first stop already sits 34% of the way toward
        ''' Mid. The lower stops move only 1.2%, 4.5% and 0.5% toward cold tint, Bot and inner
        ''' shade, so the lower half stays close to Mid.
        ''' </summary>
        Private Sub DrawBaseGradientSecondary(canvas As SKCanvas, r As SKRect, radius As Single, dpi As Single,
                                               pal As DRAVOLIOCardSurfaceVisualPalette,
                                               colors As ElevatedSurfaceColors)
            ' Very subtle tonal difference only: retain an almost-flat height profile
            ' while keeping a tiny clearer top-to-bottom separation.
            Dim t0 As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.34F)
            Dim t1 As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.46F)
            Dim t3 As SKColor = ColorMath.Mix(colors.Mid, pal.ColdTint, 0.012F)
            Dim t4 As SKColor = ColorMath.Mix(colors.Mid, colors.Bot, 0.045F)
            Dim t5 As SKColor = ColorMath.Mix(colors.Bot, pal.InnerShade, 0.005F)

            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top), New SKPoint(r.Left, r.Bottom),
                New SKColor() {t0, t1, t3, t4, t5},
                New Single() {0F, 0.18F, 0.52F, 0.86F, 1F},
                SKShaderTileMode.Clamp)
                _fill.Shader = shader
                _fill.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(r, radius, radius, _fill)
                _fill.Shader = Nothing
            End Using
        End Sub

        ''' <summary>
        ''' Uses the raw palette colours, not the accent-tinted ones. Clamp mode carries the final
        ''' transparent stop below the band, so filling the whole base rectangle lightens only the
        ''' band. For example, at TopBandEmphasis 0 the alpha stops are 16, 6 and 0, and a 300px
        ''' card at dpi 1 gets a 54px band.
        ''' </summary>
        Private Sub DrawTopLiftBandFx(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single,
                                      pal As DRAVOLIOCardSurfaceVisualPalette)
            Dim fx = ResolveFxRecipe()
            If fx.LiftAlpha = 0 Then Return
            ' The band is 10 DIPs tall or LiftHeightRatio of the card height, whichever is larger.
            Dim bandHeight As Single = Math.Max(10F * dpi, baseRect.Height * fx.LiftHeightRatio)
            Dim band As New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, baseRect.Top + bandHeight)
            Dim t0 As SKColor = ColorMath.Mix(pal.SurfaceTop, pal.Sheen, 0.72F)
            Dim t1 As SKColor = ColorMath.Mix(pal.SurfaceMid, pal.Sheen, 0.44F)
            Using liftShader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(band.Left, band.Top), New SKPoint(band.Left, band.Bottom),
                New SKColor() {ColorMath.WithAlpha(t0, fx.LiftAlpha), ColorMath.WithAlpha(t1, CByte(Math.Max(0, fx.LiftAlpha - 10))), SKColors.Transparent},
                New Single() {0F, 0.42F, 1F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.Screen,
                    .Shader = liftShader
                }
                    canvas.DrawRoundRect(baseRect, radius, radius, paint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The radial centre sits 8% of the height below the middle, and the radius is 0.8 of the
        ''' larger side. Inside 70% of the radius the gradient is transparent; beyond the radius,
        ''' Clamp holds the full edge alpha. For example, on a 400x200 card the centre is 16px low,
        ''' the radius is 320px and shading begins at 224px, so only the corners and lower edges
        ''' darken under Multiply.
        ''' </summary>
        Private Sub DrawBottomAnchorFx(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single,
                                       pal As DRAVOLIOCardSurfaceVisualPalette)
            Dim fx = ResolveFxRecipe()
            If fx.VignetteAlpha = 0 Then Return
            Using anchorShader As SKShader = SKShader.CreateRadialGradient(
                New SKPoint(baseRect.MidX, baseRect.MidY + baseRect.Height * 0.08F),
                Math.Max(baseRect.Width, baseRect.Height) * fx.VignetteRadiusMul,
                New SKColor() {SKColors.Transparent,
                               ColorMath.WithAlpha(ColorMath.Mix(pal.SurfaceBot, SKColors.Black, fx.VignetteMixT), CByte(Math.Max(0, fx.VignetteAlpha - 4))),
                               ColorMath.WithAlpha(ColorMath.Mix(pal.InnerShade, SKColors.Black, 0.35F), fx.VignetteAlpha)},
                New Single() {fx.VignetteInnerStop, 0.9F, 1F},
                SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.Multiply,
                    .Shader = anchorShader
                }
                    canvas.DrawRoundRect(baseRect, radius, radius, paint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilt on every call, so each fill computes it twice. CInt rounds each alpha before it
        ''' is clamped. For example, TopBandEmphasis 0.5 gives LiftAlpha 16 + 9 = 25, and
        ''' BottomAnchorStrength 1 gives VignetteAlpha 26.
        ''' </summary>
        Private Shared Function ResolveFxRecipe() As ElevatedSurfaceFxRecipe
            Dim intensity = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(CommonEnums.SurfaceFamily.Card)
            Return New ElevatedSurfaceFxRecipe With {
                .LiftAlpha = CByte(Math.Max(0, Math.Min(255, CInt(16F + intensity.TopBandEmphasis * 18F)))),
                .LiftMixT = 0.045F + intensity.TopBandEmphasis * 0.045F,
                .LiftHeightRatio = 0.18F + intensity.TopBandEmphasis * 0.05F,
                .UseSheen = intensity.UseTopSheen,
                .SheenAlpha = CByte(Math.Max(0, Math.Min(255, CInt(10F + intensity.SheenStrength * 16F)))),
                .SheenHeightMul = Math.Max(0.28F, intensity.SheenHeightMul),
                .VignetteAlpha = CByte(Math.Max(0, Math.Min(255, CInt(10F + intensity.BottomAnchorStrength * 16F)))),
                .VignetteMixT = 0.08F + intensity.BottomAnchorStrength * 0.06F,
                .VignetteInnerStop = 0.7F,
                .VignetteRadiusMul = 0.8F
            }
        End Function

    End Class

End Namespace
