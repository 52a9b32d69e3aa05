' Paints a soft rounded "chip" surface with SkiaSharp: a vertical three-stop body gradient, then
' sheen, vignette, edge highlight, inner shade and a thin top bevel, with optional wash and inner
' gloss passes. The Build functions turn theme colours or explicit colours into a spec. The two
' Draw entry points pass that spec to the Ensure methods, which rebuild cached shaders only when
' size, dpi or colours change. They then draw the passes in a fixed order on three reusable
' paints. Every draw method returns early once Dispose has run, and Dispose releases the paints
' and all cached shaders.
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.CommonEnums
Imports Privarex.UI.Values.DRAVOLIOVisualEffectIntensityProfiles
Imports Privarex.UI.Rendering.DRAVOLIOVisualPrimitivesPainter

Namespace Rendering

    ''' <summary>
    ''' Holds mutable paint and shader caches, so one instance should be drawn from one thread at a
    ''' time. Each chip size and colour change rebuilds the caches, so sharing an instance across
    ''' chips of different sizes causes a rebuild on every switch.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSoftChipChromePainter
        Implements IDisposable

        Private _disposed As Boolean
        Private ReadOnly _chipFill As SKPaint
        Private ReadOnly _chipFx As SKPaint
        Private ReadOnly _chipBevel As SKPaint
        ''' <summary>
        ''' Cache key for _chipBodyShader. The -1 and default colour values never match a real key,
        ''' and the body shader is also rebuilt while it is Nothing.
        ''' </summary>
        Private _chipLastW As Integer = -1
        Private _chipLastH As Integer = -1
        Private _chipLastDpi100 As Integer = -1
        Private _chipLastTop As SKColor = Nothing
        Private _chipLastBot As SKColor = Nothing
        ''' <summary>
        ''' MidT is stored in thousandths, so 0.55 is kept as 550 and changes smaller than about
        ''' 0.0005 do not force a rebuild.
        ''' </summary>
        Private _chipLastMidT1000 As Integer = -1
        Private _chipLastTopA As Integer = -1
        Private _chipLastMidA As Integer = -1
        Private _chipLastBotA As Integer = -1
        Private _chipBodyShader As SKShader = Nothing
        Private _sheenShader As SKShader
        Private _vignetteShader As SKShader
        Private _edgeHighlightShader As SKShader
        Private _innerShadeShader As SKShader
        ''' <summary>
        ''' Cache key for the four fx shaders. It holds only size, dpi and the Top and Bot colours,
        ''' because those are the only spec inputs the fx shaders read.
        ''' </summary>
        Private _fxLastW As Integer = -1
        Private _fxLastH As Integer = -1
        Private _fxLastDpi100 As Integer = -1
        Private _fxLastTop As SKColor
        Private _fxLastBot As SKColor

        Public Sub New()
            ' All three paints are created once and reused by every pass. Each pass must restore
            ' Shader and BlendMode after drawing, or the next pass inherits them.
            _chipFill = New SKPaint With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill}
            ' Dither is on for the fx paint because it draws long, low-alpha gradients.
            _chipFx = New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
            _chipBevel = New SKPaint With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round}
        End Sub

        ''' <summary>
        ''' Describes the body gradient: a top stop, a middle stop at MidT (0..1 down the height)
        ''' mixed from Top and Bot, and a bottom stop, each with its own alpha.
        ''' </summary>
        Friend Structure DRAVOLIOSoftChipChromeSpec
            Friend Top As SKColor
            Friend Bot As SKColor
            Friend MidT As Single
            Friend TopAlpha As Byte
            Friend MidAlpha As Byte
            Friend BotAlpha As Byte
        End Structure

        ''' <summary>
        ''' Optional extra passes. A WashAlpha or InnerGlossAlpha of 0 turns that pass off entirely.
        ''' The multipliers scale the gloss inset and corner radius against the chip radius.
        ''' </summary>
        Friend Structure DRAVOLIOSoftChipChromeFxSpec
            Friend WashColor As SKColor
            Friend WashAlpha As Byte
            Friend InnerGlossColor As SKColor
            Friend InnerGlossAlpha As Byte
            Friend InnerGlossFadeT As Single
            Friend InnerInsetMul As Single
            Friend InnerRadMul As Single
        End Structure

        Friend Sub DrawSoftChipChromeBody(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, r As SKRect,
                                                 radius As Single, dpi As Single,
                                                 spec As DRAVOLIOSoftChipChromeSpec)
            ' Rects of 1 px or less in either direction draw nothing.
            If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The body cache must be fresh before the base gradient is drawn. The fx cache is
            ' refreshed too, because the sheen and vignette passes below read it.
            EnsureSoftChipChromeCache(r, dpi, spec)
            EnsureSoftChipFxCache(r, dpi, spec)

            ' When the gateway reports that it drew the material body, only the base gradient is
            ' skipped. Sheen, vignette and bevel still draw on top of its output.
            Dim nativeHandledBody As Boolean = DRAVOLIOSurfaceMaterialComponentGateway.TryDrawSelectorChromeMaterialBody(
                canvas, ctx, r,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3)

            ' The cached gradients run from y 0 to the cached height, so every pass draws against
            ' the rect handed to the callback rather than r. The clip keeps rect-shaped fills
            ' inside the rounded corners.
            WithTranslatedLocalRect(canvas, r, Sub(lr)
                                                   WithClipRoundRect(canvas, lr, radius, Sub()
                                                                                             If Not nativeHandledBody Then
                                                                                                 ' The order matters: the base goes first so the
                                                                                                 ' SoftLight sheen has pixels to blend with, and the
                                                                                                 ' bevel goes last so nothing covers it.
                                                                                                 DrawSoftChipBaseGradient(canvas, lr, radius)
                                                                                             End If
                                                                                             DrawSoftChipSheenFx(canvas, lr)
                                                                                             DrawSoftChipVignetteFx(canvas, lr)
                                                                                             DrawSoftChipTopMicroBevel(canvas, lr, radius, dpi)
                                                                                         End Sub)
                                               End Sub)
        End Sub

        ''' <summary>
        ''' Uses an fx spec whose wash and gloss alphas are both 0, so only the three cached passes
        ''' (edge highlight, sheen, inner shade) produce output.
        ''' </summary>
        Friend Sub DrawSoftChipChromeFx(canvas As SKCanvas,
                                        r As SKRect,
                                        radius As Single,
                                        dpi As Single,
                                        spec As DRAVOLIOSoftChipChromeSpec)
            Dim fxSpec As New DRAVOLIOSoftChipChromeFxSpec With {
                .WashColor = SKColors.Transparent,
                .WashAlpha = 0,
                .InnerGlossColor = SKColors.White,
                .InnerGlossAlpha = 0,
                .InnerGlossFadeT = 0.42F,
                .InnerInsetMul = 0.08F,
                .InnerRadMul = 0.82F
            }
            DrawSoftChipChromeFx(canvas, r, radius, dpi, spec, fxSpec)
        End Sub

        ''' <summary>
        ''' Unlike the body path, this never refreshes the body shader and never draws the vignette
        ''' or bevel. It uses IsEmpty rather than the 1 px limit, but the wash and gloss passes
        ''' apply that limit themselves.
        ''' </summary>
        Friend Sub DrawSoftChipChromeFx(canvas As SKCanvas,
                                        r As SKRect,
                                        radius As Single,
                                        dpi As Single,
                                        spec As DRAVOLIOSoftChipChromeSpec,
                                        fxSpec As DRAVOLIOSoftChipChromeFxSpec)
            If _disposed OrElse canvas Is Nothing OrElse r.IsEmpty Then
                Return
            End If

            If radius < 0.0F Then
                radius = 0.0F
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            EnsureSoftChipFxCache(r, dpi, spec)
            WithTranslatedLocalRect(canvas, r, Sub(lr)
                                                   WithClipRoundRect(canvas, lr, radius, Sub()
                                                                                             ' Each pass resets the shared paint and sets its own
                                                                                             ' blend. The edge highlight composites normally, the
                                                                                             ' sheen brightens with Screen, and the inner shade
                                                                                             ' darkens with Multiply. The paint is put back to no
                                                                                             ' shader and SrcOver for later users.
                                                                                             PrepareChipFxPaint(SKBlendMode.SrcOver)
                                                                                             _chipFx.Shader = _edgeHighlightShader
                                                                                             canvas.DrawRoundRect(lr, radius, radius, _chipFx)
                                                                                             PrepareChipFxPaint(SKBlendMode.Screen)
                                                                                             _chipFx.Shader = _sheenShader
                                                                                             ' The sheen shader is Nothing when the chip profile
                                                                                             ' disables the top sheen, so that draw is skipped.
                                                                                             If _sheenShader IsNot Nothing Then
                                                                                                 canvas.DrawRoundRect(lr, radius, radius, _chipFx)
                                                                                             End If
                                                                                             PrepareChipFxPaint(SKBlendMode.Multiply)
                                                                                             _chipFx.Shader = _innerShadeShader
                                                                                             canvas.DrawRoundRect(lr, radius, radius, _chipFx)
                                                                                             _chipFx.Shader = Nothing
                                                                                             _chipFx.BlendMode = SKBlendMode.SrcOver
                                                                                         End Sub)
                                               End Sub)
            ' These two passes run outside the translated block and work in r's own coordinates.
            ' Their shaders are built from r.Left, r.Top and r.Bottom.
            DrawSoftChipCustomWashFx(canvas, r, radius, fxSpec)
            DrawSoftChipCustomInnerGlossFx(canvas, r, radius, fxSpec)
        End Sub

        Friend Shared Function BuildSoftChipChromeSpec(appTheme As IMASAppTheme,
                                                       surfaceTheme As IMASFoundationSurfaceTheme,
                                                       Optional midT As Single = 0.55F,
                                                       Optional topA As Byte = 165,
                                                       Optional midA As Byte = 145,
                                                       Optional botA As Byte = 165) As DRAVOLIOSoftChipChromeSpec
            ' An explicit surface theme takes priority. Otherwise the Foundation surface of the
            ' app theme is used, and if neither is available the call throws instead of drawing
            ' with missing colours.
            Dim s As IMASFoundationSurfaceTheme = If(surfaceTheme, If(appTheme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface))
            If s Is Nothing Then
                Throw New InvalidOperationException("IMASFoundationSurfaceTheme is required.")
            End If
            Dim profile As AcrylicSurfaceIntensityProfile = ResolveAcrylic(SurfaceFamily.Chip)
            Dim baseTop As SKColor = s.SurfaceTop
            Dim baseMid As SKColor = s.SurfaceMid
            Dim baseBot As SKColor = s.SurfaceBot
            ' For example, with TopBandEmphasis 1 the top colour is mixed 5.5% and the mid colour
            ' 2.4% toward white. With 0 they are left unchanged.
            If profile.TopBandEmphasis > 0.0F Then
                baseTop = ColorMath.Mix(baseTop, SKColors.White, profile.TopBandEmphasis * 0.055F)
                baseMid = ColorMath.Mix(baseMid, SKColors.White, profile.TopBandEmphasis * 0.024F)
            End If
            If profile.BottomAnchorStrength > 0.0F Then
                ' BottomAnchorStrength 1 mixes the bottom colour 16% of the way toward a version
                ' of itself darkened by 0.18. That gives the chip a heavier base.
                baseBot = ColorMath.Mix(baseBot, ColorMath.TowardBlack(baseBot, 0.18F), profile.BottomAnchorStrength * 0.16F)
            End If
            Dim midClamped As Single = SanitizeUnitSingle(midT, 0.55F)
            ' Top and Bot are each pulled slightly toward the mid colour (16% and 10%) to soften
            ' the ends of the gradient. The mid colour is not stored; the body cache recreates it
            ' by mixing Top and Bot at MidT.
            Return New DRAVOLIOSoftChipChromeSpec With {.Top = ColorMath.Mix(baseTop, baseMid, 0.16F), .Bot = ColorMath.Mix(baseBot, baseMid, 0.1F), .MidT = midClamped, .TopAlpha = topA, .MidAlpha = midA, .BotAlpha = botA}
        End Function

        ''' <summary>
        ''' Takes the colours as given. The only processing is the MidT sanitising, which uses 0.5
        ''' where the theme overload uses 0.55.
        ''' </summary>
        Friend Shared Function BuildSoftChipChromeSpec(top As SKColor,
                                                       bot As SKColor,
                                                       midT As Single,
                                                       topA As Byte,
                                                       midA As Byte,
                                                       botA As Byte) As DRAVOLIOSoftChipChromeSpec
            Dim midClamped As Single = SanitizeUnitSingle(midT, 0.5F)
            Return New DRAVOLIOSoftChipChromeSpec With {.Top = top, .Bot = bot, .MidT = midClamped, .TopAlpha = topA, .MidAlpha = midA, .BotAlpha = botA}
        End Function

        Private Sub EnsureSoftChipChromeCache(r As SKRect, dpi As Single, spec As DRAVOLIOSoftChipChromeSpec)
            Dim dk As SizeDpiKey = BuildSizeDpiKey(r, dpi)
            Dim midClamped As Single = SanitizeUnitSingle(spec.MidT, 0.5F)
            Dim midKey1000 As Integer = CInt(midClamped * 1000.0F)
            Dim lastKey As New SizeDpiKey With {.W = _chipLastW, .H = _chipLastH, .Dpi100 = _chipLastDpi100}
            ' Any change in size key, either colour, the MidT thousandths or any of the three
            ' alphas rebuilds the shader. The previous shader is disposed first so it is not
            ' leaked.
            If _chipBodyShader Is Nothing OrElse
               Not SizeDpiKeyEquals(dk, lastKey) OrElse
               spec.Top <> _chipLastTop OrElse
               spec.Bot <> _chipLastBot OrElse
               midKey1000 <> _chipLastMidT1000 OrElse
               spec.TopAlpha <> _chipLastTopA OrElse
               spec.MidAlpha <> _chipLastMidA OrElse
               spec.BotAlpha <> _chipLastBotA Then
                DisposeShader(_chipBodyShader)
                ' The mid colour is forced opaque before MidAlpha is applied, so its alpha comes
                ' only from MidAlpha. With the theme defaults of 165/145/165, the middle band is
                ' slightly more see-through than the ends.
                Dim midOpaque As SKColor = ColorMath.WithAlpha(ColorMath.Mix(spec.Top, spec.Bot, midClamped), 255.0F)
                Dim topColor As SKColor = WithAlphaByte(spec.Top, spec.TopAlpha)
                Dim midColor As SKColor = WithAlphaByte(midOpaque, spec.MidAlpha)
                Dim botColor As SKColor = WithAlphaByte(spec.Bot, spec.BotAlpha)
                ' The gradient spans the key height dk.H, not r.Height, so it matches the cache
                ' key it was built for. Clamp holds the end colours beyond it.
                _chipBodyShader = SKShader.CreateLinearGradient(New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, CSng(dk.H)),
                                                                New SKColor() {topColor, midColor, botColor},
                                                                New Single() {0.0F, midClamped, 1.0F},
                                                                SKShaderTileMode.Clamp)
                _chipLastW = dk.W
                _chipLastH = dk.H
                _chipLastDpi100 = dk.Dpi100
                _chipLastTop = spec.Top
                _chipLastBot = spec.Bot
                _chipLastMidT1000 = midKey1000
                _chipLastTopA = spec.TopAlpha
                _chipLastMidA = spec.MidAlpha
                _chipLastBotA = spec.BotAlpha
            End If
        End Sub

        Private Sub EnsureSoftChipFxCache(r As SKRect, dpi As Single, spec As DRAVOLIOSoftChipChromeSpec)
            Dim dk As SizeDpiKey = BuildSizeDpiKey(r, dpi)
            Dim lastKey As New SizeDpiKey With {.W = _fxLastW, .H = _fxLastH, .Dpi100 = _fxLastDpi100}
            ' Rebuilds when a shader is missing, the size key changes, or Top or Bot changes. The
            ' recipe is read fresh on each rebuild but is not part of the key, so a recipe change
            ' alone does not rebuild.
            If _sheenShader Is Nothing OrElse
               _edgeHighlightShader Is Nothing OrElse
               _innerShadeShader Is Nothing OrElse
               Not SizeDpiKeyEquals(dk, lastKey) OrElse
               spec.Top <> _fxLastTop OrElse
               spec.Bot <> _fxLastBot Then
                DisposeShader(_sheenShader)
                DisposeShader(_edgeHighlightShader)
                DisposeShader(_innerShadeShader)
                DisposeShader(_vignetteShader)
                _vignetteShader = Nothing
                ' The fx tints use only the RGB of Top and Bot, forced opaque, so the spec alphas
                ' never affect the fx shaders.
                Dim tintTop As New SKColor(spec.Top.Red, spec.Top.Green, spec.Top.Blue, CByte(255))
                Dim tintBot As New SKColor(spec.Bot.Red, spec.Bot.Green, spec.Bot.Blue, CByte(255))
                Dim fxRecipe As SoftChipFxRecipe = ResolveSoftChipFxRecipe()
                _edgeHighlightShader = SKShader.CreateLinearGradient(New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, CSng(dk.H)),
                                                                     New SKColor() {ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, tintTop, fxRecipe.EdgeMixT), fxRecipe.EdgeHiA), SKColors.Transparent},
                                                                     New Single() {0.0F, fxRecipe.EdgeFadeStop}, SKShaderTileMode.Clamp)
                ' With SheenA 0 the sheen shader is Nothing and both sheen draws skip it. The
                ' second stop is 10 alpha weaker than the peak, floored at 0; for example, SheenA
                ' 42 gives 32.
                _sheenShader = If(fxRecipe.SheenA > 0,
                                  SKShader.CreateLinearGradient(New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, CSng(dk.H)),
                                                                New SKColor() {SKColors.Transparent,
                                                                               ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, tintTop, fxRecipe.SheenMixT + 0.02F), CByte(Math.Max(0, fxRecipe.SheenA - 10))),
                                                                               ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, tintTop, fxRecipe.SheenMixT), fxRecipe.SheenA),
                                                                               SKColors.Transparent},
                                                                New Single() {fxRecipe.SheenMid0, fxRecipe.SheenMid1, fxRecipe.SheenMid2, 0.85F},
                                                                SKShaderTileMode.Clamp),
                                  Nothing)
                ' Transparent down to ShadeStart, then ramping to ShadeA at the bottom edge. For
                ' example, ShadeStart 0.81 on a 30 px chip starts darkening at about 24.3 px.
                _innerShadeShader = SKShader.CreateLinearGradient(New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, CSng(dk.H)),
                                                                  New SKColor() {SKColors.Transparent, ColorMath.WithAlpha(ColorMath.Mix(tintBot, SKColors.Black, fxRecipe.ShadeMixT), fxRecipe.ShadeA)},
                                                                  New Single() {fxRecipe.ShadeStart, 1.0F}, SKShaderTileMode.Clamp)
                ' Centred horizontally, slightly above mid-height, with a radius of 0.8 × the
                ' longer side. For a 100 × 30 chip the centre is (50, 14.4) and the radius is 80,
                ' and darkening begins 57.6 px out from the centre.
                _vignetteShader = If(fxRecipe.VignetteA > 0,
                                     SKShader.CreateRadialGradient(New SKPoint(dk.W * 0.5F, dk.H * fxRecipe.VignetteCenterYMul),
                                                                   Math.Max(CSng(dk.W), CSng(dk.H)) * fxRecipe.VignetteRadiusMul,
                                                                   New SKColor() {SKColors.Transparent,
                                                                                  ColorMath.WithAlpha(ColorMath.Mix(tintBot, SKColors.Black, 0.08F + (fxRecipe.ShadeMixT - 0.06F) * 0.8333333F), fxRecipe.VignetteA)},
                                                                   New Single() {0.72F, 1.0F},
                                                                   SKShaderTileMode.Clamp),
                                     Nothing)
                _fxLastW = dk.W
                _fxLastH = dk.H
                _fxLastDpi100 = dk.Dpi100
                _fxLastTop = spec.Top
                _fxLastBot = spec.Bot
            End If
        End Sub

        ''' <summary>
        ''' Fx tuning values derived from the chip intensity profile. Alphas are bytes, and the
        ''' remaining values are mix weights or gradient positions in 0..1 of the chip height or
        ''' size.
        ''' </summary>
        Private Structure SoftChipFxRecipe
            Friend EdgeHiA As Byte
            Friend SheenA As Byte
            Friend ShadeA As Byte
            Friend VignetteA As Byte
            Friend EdgeMixT As Single
            Friend SheenMixT As Single
            Friend ShadeMixT As Single
            Friend EdgeFadeStop As Single
            Friend SheenMid0 As Single
            Friend SheenMid1 As Single
            Friend SheenMid2 As Single
            Friend ShadeStart As Single
            Friend VignetteCenterYMul As Single
            Friend VignetteRadiusMul As Single
        End Structure

        Private Shared Function ResolveSoftChipFxRecipe() As SoftChipFxRecipe
            Dim profile As AcrylicSurfaceIntensityProfile = ResolveAcrylic(SurfaceFamily.Chip)
            ' Every alpha is clamped to 0..255 before CByte, which would otherwise throw on
            ' overflow. For example, TopBandEmphasis 1 gives EdgeHiA 18 + 24 + 10 = 52, and
            ' EdgeFadeStop 0.22.
            Return New SoftChipFxRecipe With {
                .EdgeHiA = CByte(Math.Max(0, Math.Min(255, CInt(18.0F + profile.TopBandEmphasis * 24.0F + profile.TopBandEmphasis * 10.0F)))),
                .SheenA = If(profile.UseTopSheen, CByte(Math.Max(0, Math.Min(255, CInt(12.0F + profile.SheenStrength * 30.0F)))), CByte(0)),
                .ShadeA = CByte(Math.Max(0, Math.Min(255, CInt(5.0F + profile.BottomAnchorStrength * 12.0F)))),
                .VignetteA = CByte(Math.Max(0, Math.Min(255, CInt(4.0F + profile.BottomAnchorStrength * 9.0F)))),
                .EdgeMixT = 0.035F + profile.TopBandEmphasis * 0.05F,
                .SheenMixT = 0.03F + profile.SheenStrength * 0.045F,
                .ShadeMixT = 0.065F + profile.BottomAnchorStrength * 0.065F,
                .EdgeFadeStop = Math.Max(0.1F, Math.Min(0.32F, 0.15F + profile.TopBandEmphasis * 0.07F)),
                .SheenMid0 = 0.08F,
                .SheenMid1 = Math.Max(0.22F, Math.Min(0.46F, 0.28F + ((profile.SheenHeightMul - 0.78F) * 0.12F))),
                .SheenMid2 = 0.0F,
                .ShadeStart = Math.Max(0.68F, Math.Min(0.9F, 0.81F - profile.BottomAnchorStrength * 0.07F)),
                .VignetteCenterYMul = 0.48F,
                .VignetteRadiusMul = 0.8F
            }
        End Function

        Private Sub DrawSoftChipBaseGradient(canvas As SKCanvas, localRect As SKRect, radius As Single)
            ' The shader is detached after the draw so the shared fill paint does not keep
            ' referencing a cached shader that a later rebuild disposes.
            _chipFill.Shader = _chipBodyShader
            _chipFill.BlendMode = SKBlendMode.SrcOver
            canvas.DrawRoundRect(localRect, radius, radius, _chipFill)
            _chipFill.Shader = Nothing
        End Sub

        Private Sub DrawSoftChipSheenFx(canvas As SKCanvas, localRect As SKRect)
            If _sheenShader IsNot Nothing Then
                _chipFx.Shader = _sheenShader
                ' SoftLight is used here, whereas the fx entry point draws the same sheen with
                ' Screen. The full rect is filled because the caller's rounded clip trims the
                ' corners.
                _chipFx.BlendMode = SKBlendMode.SoftLight
                canvas.DrawRect(localRect, _chipFx)
                _chipFx.Shader = Nothing
                _chipFx.BlendMode = SKBlendMode.SrcOver
            End If
        End Sub

        Private Sub DrawSoftChipVignetteFx(canvas As SKCanvas, localRect As SKRect)
            If _vignetteShader IsNot Nothing Then
                _chipFx.Shader = _vignetteShader
                _chipFx.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRect(localRect, _chipFx)
                _chipFx.Shader = Nothing
            End If
        End Sub

        Private Sub DrawSoftChipTopMicroBevel(canvas As SKCanvas, localRect As SKRect, radius As Single, dpi As Single)
            ' At dpi 1 the stroke is 1.05 px with an inset of 1. At dpi 2 it is 2.1 px with an
            ' inset of 2, which keeps the line fully below the top edge.
            Dim sw As Single = Math.Max(1.05F * dpi, 1.0F)
            Dim inset As Single = Math.Max(sw * 0.5F, dpi)
            _chipBevel.StrokeWidth = sw
            _chipBevel.Color = ColorMath.WithAlpha(SKColors.White, CByte(30))
            ' The line is pulled in by 0.55 × radius at each end so it stays off the curved
            ' corners. For example, radius 10 on a 100-wide chip runs from 5.5 to 94.5.
            canvas.DrawLine(localRect.Left + radius * 0.55F, inset,
                            localRect.Right - radius * 0.55F, inset, _chipBevel)
        End Sub

        Private Sub DrawSoftChipCustomWashFx(canvas As SKCanvas, r As SKRect, radius As Single, fxSpec As DRAVOLIOSoftChipChromeFxSpec)
            ' WashAlpha 0 skips the pass before any shader is created.
            If canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F OrElse fxSpec.WashAlpha = 0 Then
                Return
            End If
            ' An all-zero colour is transparent black, which is the default overload's wash
            ' colour, and is treated as no wash.
            If fxSpec.WashColor.Alpha = 0 AndAlso fxSpec.WashColor.Red = 0 AndAlso fxSpec.WashColor.Green = 0 AndAlso fxSpec.WashColor.Blue = 0 Then
                Return
            End If

            ' Full alpha at the top, half at 42% of the height (integer division, so 60 becomes
            ' 30), and transparent at the bottom. Using disposes this per-call shader after it has
            ' been detached from the paint.
            Using washShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {ColorMath.WithAlpha(fxSpec.WashColor, fxSpec.WashAlpha),
                                   ColorMath.WithAlpha(fxSpec.WashColor, CByte(Math.Max(0, fxSpec.WashAlpha \ 2))),
                                   SKColors.Transparent},
                    New Single() {0.0F, 0.42F, 1.0F},
                    SKShaderTileMode.Clamp)
                PrepareChipFxPaint(SKBlendMode.SoftLight)
                _chipFx.Shader = washShader
                WithClipRoundRect(canvas, r, radius, Sub()
                                                         canvas.DrawRoundRect(r, radius, radius, _chipFx)
                                                     End Sub)
                _chipFx.Shader = Nothing
                _chipFx.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub

        Private Sub DrawSoftChipCustomInnerGlossFx(canvas As SKCanvas, r As SKRect, radius As Single, fxSpec As DRAVOLIOSoftChipChromeFxSpec)
            If canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F OrElse fxSpec.InnerGlossAlpha = 0 Then
                Return
            End If

            ' The fade stop is held between 0.12 and 1. It is then capped again at 0.22 in the
            ' gradient, so the default 0.42 ends up at 0.22.
            Dim fadeT As Single = Clamp01(fxSpec.InnerGlossFadeT)
            If fadeT < 0.12F Then
                fadeT = 0.12F
            End If
            Dim insetMul As Single = Math.Max(0.0F, fxSpec.InnerInsetMul)
            Dim radMul As Single = Math.Max(0.0F, fxSpec.InnerRadMul)
            ' At least 1 px inset. For example, radius 10 with InsetMul 0.08 gives 0.8, which is
            ' raised to 1.
            Dim inset As Single = Math.Max(1.0F, radius * Math.Max(0.02F, insetMul))
            Dim innerRect As SKRect = PixelSnap.InsetAll(r, inset)
            ' Chips too small to hold a meaningful inner rect after the inset draw no gloss.
            If innerRect.Width <= 2.0F OrElse innerRect.Height <= 2.0F Then
                Return
            End If

            ' The radius is capped at half the inner height so the corners cannot exceed a pill
            ' shape. For example, radius 10 × 0.82 gives 8.2.
            Dim innerRadius As Single = Math.Max(0.0F, Math.Min(innerRect.Height * 0.5F, radius * Math.Max(0.1F, radMul)))
            innerRadius = PixelSnap.SafeRadius(innerRadius)

            ' The band is 14% of the inner height, between 1 and 4 px; a 28 px inner height gives
            ' 3.92 px.
            Dim glossH As Single = Math.Max(1.0F, Math.Min(innerRect.Height * 0.14F, 4.0F))
            Dim glossRect As New SKRect(innerRect.Left, innerRect.Top, innerRect.Right, Math.Min(innerRect.Bottom, innerRect.Top + glossH))
            Dim glossTopA As Integer = fxSpec.InnerGlossAlpha
            ' The top stop uses 38% of InnerGlossAlpha and the middle stop 35% of that. For
            ' example, 100 gives 38 and 13.
            Dim glossUpA As Byte = CByte(Math.Max(0, Math.Min(255, CInt(glossTopA * 0.38F))))
            Dim glossMidA As Byte = CByte(Math.Max(0, Math.Min(255, CInt(glossUpA * 0.35F))))

            Using glossShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(glossRect.Left, glossRect.Top),
                    New SKPoint(glossRect.Left, glossRect.Bottom),
                    New SKColor() {ColorMath.WithAlpha(fxSpec.InnerGlossColor, glossUpA),
                                   ColorMath.WithAlpha(fxSpec.InnerGlossColor, glossMidA),
                                   SKColors.Transparent},
                    New Single() {0.0F, Math.Min(0.22F, fadeT), 1.0F},
                    SKShaderTileMode.Clamp)
                PrepareChipFxPaint(SKBlendMode.SoftLight)
                _chipFx.Shader = glossShader
                ' The band rect is drawn through the inner rounded clip, so its top corners follow
                ' innerRadius.
                WithClipRoundRect(canvas, innerRect, innerRadius, Sub()
                                                                      canvas.DrawRect(glossRect, _chipFx)
                                                                  End Sub)
                _chipFx.Shader = Nothing
                _chipFx.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub

        ''' <summary>
        ''' Resets every property the fx passes change, including any image filter, so a pass never
        ''' inherits state from the previous user of the shared paint.
        ''' </summary>
        Private Sub PrepareChipFxPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
            _chipFx.IsAntialias = True
            _chipFx.IsDither = True
            _chipFx.Style = SKPaintStyle.Fill
            _chipFx.Color = SKColors.White
            _chipFx.Shader = Nothing
            _chipFx.ImageFilter = Nothing
            _chipFx.BlendMode = blendMode
        End Sub

        Private Shared Sub SafeDisposePaint(p As SKPaint)
            If p Is Nothing Then
                Return
            End If
            ' A failure while disposing one paint is reported to the silencer rather than thrown,
            ' so Dispose still goes on to release the remaining paints and shaders.
            Try
                p.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is set before releasing anything, so later draw calls return at their guard
            ' instead of touching disposed paints. A second Dispose call returns immediately.
            _disposed = True

            SafeDisposePaint(_chipFill)
            SafeDisposePaint(_chipFx)
            SafeDisposePaint(_chipBevel)

            DisposeShader(_chipBodyShader)
            DisposeShader(_sheenShader)
            DisposeShader(_vignetteShader)
            DisposeShader(_edgeHighlightShader)
            DisposeShader(_innerShadeShader)
        End Sub

    End Class

End Namespace
