' Paints the background into an offscreen image and replays that image on each frame, rebuilding
' it only when size, DPI, palette or any theme value it depends on changes. Render asks
' NeedsRebuild, which compares the current theme and palette against the _cached* fields. Rebuild
' refreshes those fields before drawing, because every draw helper reads the cached copies rather
' than the theme. A rebuild layers a vertical gradient, a soft-light top glow, a multiplied
' vignette, optional base noise and finally the tint and grain from BackgroundEffectsPainter, so
' the overlay settings are part of the cache key too. InvalidateCache resets every key and drops
' the image, which forces a rebuild on the next Render.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.Color

Namespace Components
    ''' <summary>
    ''' Owns painting and offscreen cache rebuild for the background surface.
    ''' </summary>
    Friend NotInheritable Class BackgroundPainter
        Implements IDisposable

        ''' <summary>
        ''' Changing this through DRAVOLIOBackground also clears the cache. Setting it directly only
        ''' takes effect when NeedsRebuild compares it.
        ''' </summary>
        Friend Property Palette As DRAVOLIOBackgroundPalette = DRAVOLIOBackgroundPalette.Default

        ''' <summary>
        ''' Draws the tint and grain into the cached image during Rebuild. Its noise shader has its
        ''' own cache, separate from this one.
        ''' </summary>
        Private ReadOnly _effects As New BackgroundEffectsPainter()

        ' ============================================================
        ' Offscreen cache (correctness + perf)
        ' ============================================================
        Private _cachedW As Integer = -1
        ''' <summary>
        ''' Sizes start at -1 and floats at NaN so that the first NeedsRebuild sees a difference;
        ''' NearlyEqual returns False whenever either side is NaN.
        ''' </summary>
        Private _cachedH As Integer = -1
        Private _cachedDpi As Single = Single.NaN
        ''' <summary>
        ''' The -1 cast serves as a palette value that the enum comparison treats as different from
        ''' the real palette on first use.
        ''' </summary>
        Private _cachedPalette As DRAVOLIOBackgroundPalette = CType(-1, DRAVOLIOBackgroundPalette)

        Private _cachedTopLift As Single = Single.NaN
        Private _cachedBottomCool As Single = Single.NaN
        ''' <summary>
        ''' Byte keys start at 0, so a theme value of 0 matches them. The size and NaN keys still
        ''' force the first rebuild.
        ''' </summary>
        Private _cachedVignetteAlpha As Byte = 0
        Private _cachedNoiseEnabled As Boolean
        Private _cachedNoiseAlpha As Byte = 0
        Private _cachedNoiseFreq As Single = Single.NaN
        Private _cachedNoiseOct As Integer = -1
        Private _cachedOverlayTintStrength As Single = Single.NaN
        Private _cachedOverlayTintMix As Single = Single.NaN
        Private _cachedOverlayGrainAlpha As Byte = 0
        Private _cachedOverlayGrainScale As Single = Single.NaN
        Private _cachedOverlayNoiseFreq As Single = Single.NaN
        Private _cachedOverlayNoiseOct As Integer = -1

        ''' <summary>
        ''' Palette colors from the last rebuild. The draw helpers paint with these values, not with
        ''' a freshly resolved palette.
        ''' </summary>
        Private _cachedBaseBg As SKColor
        Private _cachedColdTint As SKColor
        Private _cachedWashBase As SKColor
        Private _cachedVignetteBase As SKColor
        ''' <summary>
        ''' Core.Transparent is cached and compared as well, because it is the inner color of the
        ''' vignette gradient.
        ''' </summary>
        Private _cachedTransparent As SKColor

        Private _cachedVignetteRadiusFactor As Single = Single.NaN
        Private _cachedTopGlowHeightBias As Single = Single.NaN
        Private _cachedVignetteCenterLiftMul As Single = Single.NaN
        Private _cachedVignetteInnerStopBase As Single = Single.NaN
        Private _cachedVignetteInnerStopLiftMul As Single = Single.NaN
        Private _cachedVignetteInnerStopMax As Single = Single.NaN

        ''' <summary>
        ''' The finished background. It is owned here and disposed on rebuild, on invalidation and
        ''' in Dispose.
        ''' </summary>
        Private _bgImage As SKImage = Nothing

        Private _disposed As Boolean

        Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 1F OrElse rect.Height <= 1F Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            ' CInt rounds, so a rect 300.6 px wide produces a 301 px image. The image is built at
            ' the origin and drawn at the rect's top-left corner.
            Dim w As Integer = Math.Max(1, CInt(rect.Width))
            Dim h As Integer = Math.Max(1, CInt(rect.Height))

            ' When there is no image, NeedsRebuild is skipped. Otherwise NeedsRebuild resolves the
            ' theme, so a context without a background theme throws here, just as it does in
            ' Rebuild.
            If _bgImage Is Nothing OrElse NeedsRebuild(ctx, w, h, dpi) Then
                Rebuild(ctx, w, h, dpi)
            End If

            If _bgImage IsNot Nothing Then
                canvas.DrawImage(_bgImage, rect.Left, rect.Top, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Resets every key to its starting sentinel and releases the image. A settings change that
        ''' the key does not cover, such as a new surface material, relies on this call.
        ''' </summary>
        Friend Sub InvalidateCache()
            _cachedW = -1
            _cachedH = -1
            _cachedDpi = Single.NaN
            _cachedPalette = CType(-1, DRAVOLIOBackgroundPalette)

            _cachedTopLift = Single.NaN
            _cachedBottomCool = Single.NaN
            _cachedVignetteAlpha = 0
            _cachedNoiseEnabled = False
            _cachedNoiseAlpha = 0
            _cachedNoiseFreq = Single.NaN
            _cachedNoiseOct = -1
            _cachedOverlayTintStrength = Single.NaN
            _cachedOverlayTintMix = Single.NaN
            _cachedOverlayGrainAlpha = 0
            _cachedOverlayGrainScale = Single.NaN
            _cachedOverlayNoiseFreq = Single.NaN
            _cachedOverlayNoiseOct = -1

            ' Assigning Nothing to these structure fields gives the default SKColor, which a real
            ' palette color can equal; the size and DPI keys still force the rebuild.
            _cachedBaseBg = Nothing
            _cachedColdTint = Nothing
            _cachedWashBase = Nothing
            _cachedVignetteBase = Nothing
            _cachedTransparent = Nothing

            _cachedVignetteRadiusFactor = Single.NaN
            _cachedTopGlowHeightBias = Single.NaN
            _cachedVignetteCenterLiftMul = Single.NaN
            _cachedVignetteInnerStopBase = Single.NaN
            _cachedVignetteInnerStopLiftMul = Single.NaN
            _cachedVignetteInnerStopMax = Single.NaN

            If _bgImage IsNot Nothing Then
                _bgImage.Dispose()
                _bgImage = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The cheap checks run first: size, DPI with a tolerance of 0.001, and the palette enum
        ''' all return before the theme is resolved. Floats use NearlyEqual's default tolerance of
        ''' 0.0001, so 0.50005 against 0.5 counts as unchanged. Bytes, integers, booleans and colors
        ''' must match exactly.
        ''' </summary>
        Private Function NeedsRebuild(ctx As DRAVOLIOThemeContext, w As Integer, h As Integer, dpi As Single) As Boolean
            If w <> _cachedW OrElse h <> _cachedH Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(dpi, _cachedDpi, 0.001F) Then Return True
            If _cachedPalette <> Palette Then Return True

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            If Not BackgroundThemeSupport.NearlyEqual(bg.TopLift, _cachedTopLift) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.BottomCool, _cachedBottomCool) Then Return True
            If bg.VignetteAlpha <> _cachedVignetteAlpha Then Return True
            If bg.NoiseEnabled <> _cachedNoiseEnabled Then Return True
            If bg.NoiseAlpha <> _cachedNoiseAlpha Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.NoiseFrequency, _cachedNoiseFreq) Then Return True
            If bg.NoiseOctaves <> _cachedNoiseOct Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayTintStrength, _cachedOverlayTintStrength) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayTintMix, _cachedOverlayTintMix) Then Return True
            If bg.OverlayGrainAlpha <> _cachedOverlayGrainAlpha Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayGrainScale, _cachedOverlayGrainScale) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayNoiseFrequency, _cachedOverlayNoiseFreq) Then Return True
            If bg.OverlayNoiseOctaves <> _cachedOverlayNoiseOct Then Return True

            ' Colors are compared after they are resolved, so a theme whose palette colors change
            ' under the same enum value still triggers a rebuild.
            If pal.BaseBg <> _cachedBaseBg Then Return True
            If pal.ColdTint <> _cachedColdTint Then Return True
            If pal.WashBase <> _cachedWashBase Then Return True
            If pal.VignetteBase <> _cachedVignetteBase Then Return True
            If Core.Transparent <> _cachedTransparent Then Return True

            ' These are the geometry factors used by DrawTopGlow and DrawVignette.
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteRadiusFactor, _cachedVignetteRadiusFactor) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.TopGlowHeightBias, _cachedTopGlowHeightBias) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteCenterLiftMul, _cachedVignetteCenterLiftMul) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopBase, _cachedVignetteInnerStopBase) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopLiftMul, _cachedVignetteInnerStopLiftMul) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopMax, _cachedVignetteInnerStopMax) Then Return True

            Return False
        End Function

        Private Sub Rebuild(ctx As DRAVOLIOThemeContext, w As Integer, h As Integer, dpi As Single)
            ' The old image is released first. The key fields are then written before any drawing,
            ' because the draw helpers read them.
            _bgImage?.Dispose()
            _bgImage = Nothing

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            _cachedW = w
            _cachedH = h
            _cachedDpi = dpi
            _cachedPalette = Palette

            _cachedTopLift = bg.TopLift
            _cachedBottomCool = bg.BottomCool
            _cachedVignetteAlpha = bg.VignetteAlpha
            _cachedNoiseEnabled = bg.NoiseEnabled
            _cachedNoiseAlpha = bg.NoiseAlpha
            _cachedNoiseFreq = bg.NoiseFrequency
            _cachedNoiseOct = bg.NoiseOctaves
            _cachedOverlayTintStrength = bg.OverlayTintStrength
            _cachedOverlayTintMix = bg.OverlayTintMix
            _cachedOverlayGrainAlpha = bg.OverlayGrainAlpha
            _cachedOverlayGrainScale = bg.OverlayGrainScale
            _cachedOverlayNoiseFreq = bg.OverlayNoiseFrequency
            _cachedOverlayNoiseOct = bg.OverlayNoiseOctaves

            _cachedBaseBg = pal.BaseBg
            _cachedColdTint = pal.ColdTint
            _cachedWashBase = pal.WashBase
            _cachedVignetteBase = pal.VignetteBase
            _cachedTransparent = Core.Transparent

            _cachedVignetteRadiusFactor = bg.VignetteRadiusFactor
            _cachedTopGlowHeightBias = bg.TopGlowHeightBias
            _cachedVignetteCenterLiftMul = bg.VignetteCenterLiftMul
            _cachedVignetteInnerStopBase = bg.VignetteInnerStopBase
            _cachedVignetteInnerStopLiftMul = bg.VignetteInnerStopLiftMul
            _cachedVignetteInnerStopMax = bg.VignetteInnerStopMax

            ' The effects painter must use the same palette selection as this painter before it
            ' renders into the image.
            _effects.Palette = Palette

            ' The surface is disposed when the Using block ends. The snapshot taken from it is a
            ' separate image that outlives the surface.
            Using surface = SKSurface.Create(New SKImageInfo(w, h, SKColorType.Rgba8888, SKAlphaType.Premul))
                Dim c = surface.Canvas
                Dim r As New SKRect(0, 0, w, h)

                ' Order matters. The SoftLight and Multiply passes below only alter what is
                ' already drawn, so the base fill and gradient must come first and the effects
                ' last.
                c.Clear(_cachedBaseBg)

                DrawBaseGradient(c, r)
                DrawTopGlow(c, r, bg)
                DrawVignette(c, r, bg)
                DrawBaseNoise(c, r)
                _effects.Render(c, ctx, r, dpi)

                _bgImage = surface.Snapshot()
            End Using
        End Sub

        Private Sub DrawBaseGradient(canvas As SKCanvas, r As SKRect)
            ' TopLift weights the top gradient stop toward WashBase, and BottomCool weights the
            ' bottom stop toward ColdTint.
            Dim topColor As SKColor = ColorMath.Mix(_cachedBaseBg, _cachedWashBase, _cachedTopLift)
            Dim bottomColor As SKColor = ColorMath.Mix(_cachedBaseBg, _cachedColdTint, _cachedBottomCool)

            Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True}
                Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.MidX, r.Top),
                New SKPoint(r.MidX, r.Bottom),
                New SKColor() {topColor, bottomColor},
                New Single() {0F, 1F},
                SKShaderTileMode.Clamp)
                    p.Shader = shader
                    canvas.DrawRect(r, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawTopGlow(canvas As SKCanvas, r As SKRect, bg As IMASBackgroundTheme)
            Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .BlendMode = SKBlendMode.SoftLight}
                ' Example: a height of 600, a radius factor of 0.8 and a bias of 0.1 give a glow
                ' band 600 × 0.3 = 180 px tall at the top.
                Dim glowH As Single = r.Height * (1F - _cachedVignetteRadiusFactor + _cachedTopGlowHeightBias)
                Dim glow As New SKRect(r.Left, r.Top, r.Right, r.Top + glowH)

                ' The glow reuses the overlay tint settings. The mix picks between wash and cold
                ' tint, and the strength becomes an alpha clamped to 0..255. The glow fades to
                ' transparent at the bottom of the band.
                Dim glowMix = BackgroundThemeSupport.Clamp01(bg.OverlayTintMix)
                Dim glowA As Byte = CByte(Math.Max(0, Math.Min(255, CInt(bg.OverlayTintStrength * 255F))))
                Dim glowColor As SKColor = ColorMath.Mix(_cachedWashBase, _cachedColdTint, glowMix).WithAlpha(glowA)

                Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(glow.Left, glow.Top),
                New SKPoint(glow.Left, glow.Bottom),
                New SKColor() {glowColor, SKColors.Transparent},
                New Single() {0F, 1F},
                SKShaderTileMode.Clamp)
                    p.Shader = shader
                    canvas.DrawRect(glow, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawVignette(canvas As SKCanvas, r As SKRect, bg As IMASBackgroundTheme)
            ' A vignette alpha of zero skips the pass entirely.
            If _cachedVignetteAlpha <= 0 Then Return

            Using p As New SKPaint() With {.IsAntialias = True, .BlendMode = SKBlendMode.Multiply}
                ' The center rises with TopLift. Example: a height of 600, TopLift 0.1 and a lift
                ' multiplier of 0.5 move the center from y 300 to y 270.
                Dim center As New SKPoint(r.MidX, r.MidY - (r.Height * (_cachedTopLift * _cachedVignetteCenterLiftMul)))
                ' The radius scales with width alone: a surface 1000 px wide with factor 0.8 gets
                ' an 800 px radius.
                Dim radius As Single = r.Width * _cachedVignetteRadiusFactor

                ' Example: base 0.4 plus TopLift 0.1 × multiplier 1 gives 0.5, which a maximum of
                ' 0.45 caps at 0.45. Inside that fraction of the radius the vignette is fully
                ' transparent; beyond it, the vignette darkens toward the edge through Multiply.
                Dim innerStop As Single = _cachedVignetteInnerStopBase + (_cachedTopLift * _cachedVignetteInnerStopLiftMul)
                innerStop = Math.Max(0F, Math.Min(_cachedVignetteInnerStopMax, innerStop))

                Using shader As SKShader = SKShader.CreateRadialGradient(
                    center,
                    radius,
                    New SKColor() {_cachedTransparent, _cachedVignetteBase.WithAlpha(_cachedVignetteAlpha)},
                    New Single() {innerStop, 1F},
                    SKShaderTileMode.Clamp
                )
                    p.Shader = shader
                    canvas.DrawRect(r, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawBaseNoise(canvas As SKCanvas, r As SKRect)
            ' Base noise needs both the enable flag and a non-zero alpha.
            If (Not _cachedNoiseEnabled) OrElse _cachedNoiseAlpha <= 0 Then Return

            Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .BlendMode = SKBlendMode.SoftLight}
                p.Color = _cachedWashBase.WithAlpha(_cachedNoiseAlpha)

                ' Frequency is floored at 0.2 and octaves at 1. No tile size is passed, so unlike
                ' the grain, this noise is not stitched.
                Dim freq As Single = Math.Max(0.2F, _cachedNoiseFreq)
                Dim octaves As Integer = Math.Max(1, _cachedNoiseOct)

                Using shader As SKShader = SKShader.CreatePerlinNoiseFractalNoise(freq, freq, octaves, 0F)
                    p.Shader = shader
                    canvas.DrawRect(r, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Dispose is idempotent. Disposal of the effects painter is wrapped so that a failure
        ''' there is passed to the exception silencer instead of escaping Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            _bgImage?.Dispose()
            _bgImage = Nothing

            Try : _effects.Dispose() : Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Surfaces\Background\BackgroundPainter.vb", 385)
            End Try
        End Sub
    End Class
End Namespace
