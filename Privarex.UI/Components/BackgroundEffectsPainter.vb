' Paints the two overlay passes that sit on top of an already painted background: a flat
' translucent tint, then a soft-light grain made from a tiled fractal Perlin noise shader. Render
' resolves the theme and palette from the context and calls DrawTint and then DrawGrain, each only
' when its strength or alpha is above zero. The noise shader is kept between calls and rebuilt
' only when tile size, DPI, noise frequency or octave count change, with the _last* fields acting
' as its cache key. The two paints are reused on every call and are released together with the
' shader in Dispose.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.Color

Namespace Components
    ''' <summary>
    ''' Owns destructive post-background effects such as tint and grain.
    ''' </summary>
    Friend NotInheritable Class BackgroundEffectsPainter
        Implements IDisposable

        ''' <summary>
        ''' Selects which palette set GetPalette reads; BackgroundPainter copies its own palette
        ''' selection here before each rebuild.
        ''' </summary>
        Friend Property Palette As DRAVOLIOBackgroundPalette = DRAVOLIOBackgroundPalette.Default

        ''' <summary>
        ''' Cache key for _noiseShader. Because _noiseShader starts as Nothing and NearlyEqual
        ''' rejects the NaN frequency, the first grain pass always builds the shader.
        ''' </summary>
        Private _lastTileW As Integer = -1
        Private _lastTileH As Integer = -1
        Private _lastDpi100 As Integer = -1
        Private _lastNoiseFreq As Single = Single.NaN
        Private _lastNoiseOct As Integer = -1

        Private _noiseShader As SKShader = Nothing

        Private ReadOnly _tintPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True}
        Private ReadOnly _grainPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True}

        Private _disposed As Boolean

        Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 1F OrElse rect.Height <= 1F Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            ' Clamp01 maps NaN, infinite or out-of-range strengths into 0..1, and the small
            ' threshold skips a tint that would not be visible.
            Dim tintStrength = BackgroundThemeSupport.Clamp01(bg.OverlayTintStrength)
            If tintStrength > 0.0001F Then
                DrawTint(canvas, rect, pal, bg, tintStrength)
            End If

            If bg.OverlayGrainAlpha > 0 Then
                DrawGrain(canvas, rect, dpi, pal, bg)
            End If
        End Sub

        Private Sub DrawTint(canvas As SKCanvas,
                             rect As SKRect,
                             pal As BackgroundThemeSupport.BgPalette,
                             bg As IMASBackgroundTheme,
                             tintStrength As Single)

            ' Example: a strength of 0.5 gives CInt(127.5), which VB rounds to even, so the alpha
            ' is 128.
            Dim a As Byte = CByte(Math.Max(0, Math.Min(255, CInt(255F * tintStrength))))
            Dim tintMix = BackgroundThemeSupport.Clamp01(bg.OverlayTintMix)
            ' The tint hue is mixed between the base background and the cold tint by
            ' OverlayTintMix, and the strength becomes its alpha.
            Dim tintColor As SKColor = ColorMath.Mix(pal.BaseBg, pal.ColdTint, tintMix).WithAlpha(a)

            _tintPaint.Color = tintColor
            ' Blend mode and shader are set on every call because the same paint object is reused
            ' across calls.
            _tintPaint.BlendMode = SKBlendMode.SrcOver
            _tintPaint.Shader = Nothing
            canvas.DrawRect(rect, _tintPaint)
        End Sub

        Private Sub DrawGrain(canvas As SKCanvas,
                              rect As SKRect,
                              dpi As Single,
                              pal As BackgroundThemeSupport.BgPalette,
                              bg As IMASBackgroundTheme)

            ' DPI is keyed in hundredths, so a DPI change smaller than 0.01 does not rebuild the
            ' shader on its own.
            Dim dpi100 = CInt(dpi * 100F)
            Dim grainScaleMin = 0.6F
            Dim grainBaseTile = 72F
            Dim grainScale = Math.Max(grainScaleMin, bg.OverlayGrainScale)
            ' Example: scale 1.0 at dpi 1.5 gives a 108 px tile. Scale 0.3 is lifted to 0.6,
            ' giving 43 px at dpi 1. Dpi 4 at scale 1 gives 288 px, which is clamped to 220.
            Dim tile = CInt(grainBaseTile * grainScale * dpi)
            tile = Math.Max(32, Math.Min(220, tile))

            Dim tw = tile
            Dim th = tile
            Dim noiseFreq = bg.OverlayNoiseFrequency
            Dim noiseOct = Math.Max(1, bg.OverlayNoiseOctaves)

            ' Any difference in the key causes a rebuild. Tile width and height are equal here,
            ' but they are kept as separate key fields.
            Dim needs =
                (_noiseShader Is Nothing) OrElse
                tw <> _lastTileW OrElse th <> _lastTileH OrElse dpi100 <> _lastDpi100 OrElse
                Not BackgroundThemeSupport.NearlyEqual(noiseFreq, _lastNoiseFreq, 0.0001F) OrElse
                noiseOct <> _lastNoiseOct

            If needs Then
                RebuildNoiseShader(tw, th, noiseFreq, noiseOct)
                _lastTileW = tw
                _lastTileH = th
                _lastDpi100 = dpi100
                _lastNoiseFreq = noiseFreq
                _lastNoiseOct = noiseOct
            End If

            ' The grain color is the vignette color with the theme's grain alpha. SoftLight lets
            ' the noise lighten and darken what lies beneath instead of covering it.
            _grainPaint.Color = pal.VignetteBase.WithAlpha(bg.OverlayGrainAlpha)
            _grainPaint.BlendMode = SKBlendMode.SoftLight
            _grainPaint.Shader = _noiseShader
            canvas.DrawRect(rect, _grainPaint)
            ' Detaching the shader keeps the reused paint from holding a shader that a later
            ' rebuild disposes.
            _grainPaint.Shader = Nothing
        End Sub

        Private Sub RebuildNoiseShader(tw As Integer, th As Integer, freq As Single, oct As Integer)
            _noiseShader?.Dispose()
            _noiseShader = Nothing

            ' A non-positive frequency falls back to 0.9. Passing tileSize makes Skia stitch the
            ' noise so it repeats seamlessly every tw by th pixels.
            Dim f As Single = If(freq > 0F, freq, 0.9F)
            Dim o As Integer = Math.Max(1, oct)
            Dim tileSize As New SKSizeI(tw, th)
            _noiseShader = SKShader.CreatePerlinNoiseFractalNoise(f, f, o, 0F, tileSize)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose is idempotent, and Render returns early once it has run.
            If _disposed Then Return
            _disposed = True

            _noiseShader?.Dispose()
            _noiseShader = Nothing

            _tintPaint.Dispose()
            _grainPaint.Dispose()
        End Sub
    End Class
End Namespace
