' Paints a layered acrylic surface into a rounded rectangle on a SkiaSharp canvas. The core
' routine checks its inputs, resolves the base rect, the snapped radius, the theme palette and the
' family tunings. It then draws the body and stacks optional overlays on top: menu edge highlight,
' gloss band, edge fade, grain, bottom shade and rims. The body pass takes two gradient shaders
' from EnsureCoolAcrylicShaders, which rebuilds them only when size, dpi, family or derived
' colours change; the grain overlay takes a tiled noise shader from EnsureGrainCache. Most
' overlays use Screen, Multiply or SoftLight blending, which depend on the pixels already drawn,
' so the layer order in the core method determines the final look.
Imports SkiaSharp

Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.CommonEnums

Namespace Rendering

    Partial Friend NotInheritable Class DRAVOLIOAcrylicEffectPainter


        ''' <summary>
        ''' Full variant: runs the core with rims on, so the inner border colour also reaches the
        ''' body's border strokes.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody(canvas As SKCanvas,
                                       ctx As DRAVOLIOThemeContext,
                                       r As SKRect,
                                       dpi As Single,
                                       contract As DRAVOLIOResolvedComponentContract)

            DrawCoolAcrylicCore_NoShadow(canvas,
                                         ctx,
                                         r,
                                         dpi,
                                         contract,
                                         drawRims:=True)
        End Sub

        ''' <summary>
        ''' Same pipeline without rims. It also passes a transparent inner border to the body pass,
        ''' so the inner stroke there is skipped as well.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody_NoShadow(canvas As SKCanvas,
                                                ctx As DRAVOLIOThemeContext,
                                                r As SKRect,
                                                dpi As Single,
                                                contract As DRAVOLIOResolvedComponentContract)

            DrawCoolAcrylicCore_NoShadow(canvas,
                                         ctx,
                                         r,
                                         dpi,
                                         contract,
                                         drawRims:=False)
        End Sub

        ''' <summary>
        ''' Renders one surface from theme context and component contract. A bad input makes it
        ''' return without drawing, except a missing contract, which throws. The palette supplies
        ''' the colours and the contract's SurfaceFamily selects every tuning profile used below.
        ''' </summary>
        Private Sub DrawCoolAcrylicCore_NoShadow(canvas As SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 r As SKRect,
                                                 dpi As Single,
                                                 contract As DRAVOLIOResolvedComponentContract,
                                                 drawRims As Boolean)

            ' These checks come before the contract check. A disposed painter, or a missing canvas
            ' or context, returns quietly even when contract is also Nothing.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            ' Rects of 1px or less in either dimension are skipped before AssertConsumable runs on
            ' the contract.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return
            End If

            ' dpi goes through SafeDpi once here; every later size in this call multiplies by the
            ' resulting value.
            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
            Dim baseRect As SKRect = Nothing

            ' Nothing is drawn when no base rect can be derived. Every layer below paints into
            ' baseRect, not the incoming r.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, metrics, baseRect) Then
                Return
            End If

            ' The radius is resolved against the base rect and then passed through SafeRadius. All
            ' layers share this one radius, so their rounded corners coincide.
            Dim resolvedRadius As Single =
                DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            resolvedRadius = PixelSnap.SafeRadius(resolvedRadius)

            ' If the theme palette cannot be resolved, the whole surface is skipped rather than
            ' drawn with default colours.
            Dim palette As DRAVOLIOAcrylicEffectPaletteResolver.AcrylicPalette = Nothing
            If Not DRAVOLIOAcrylicEffectPaletteResolver.TryResolveThemePalette(ctx, contract, palette) Then
                Return
            End If

            Dim fam As SurfaceFamily = contract.SurfaceFamily

            Dim coreTuning As DRAVOLIOAcrylicEffectTuningProfiles.AcrylicTuning =
                ResolveCoolAcrylicTuning(fam)
            Dim fxTuning As DRAVOLIOAcrylicEffectTuningProfiles.FensterFxTuning =
                ResolveCoolAcrylicFxTuning(fam)

            Dim top As SKColor = palette.Top
            Dim mid As SKColor = palette.Mid
            Dim bot As SKColor = palette.Bot
            ' The wash is faded per family before use, so the body gradient, gloss band and edge
            ' fade all share the adjusted wash.
            Dim wash As SKColor = ResolveCoolAcrylicWash(fam, palette.Wash)
            Dim borderOuter As SKColor = palette.BorderOuter
            Dim borderInner As SKColor = palette.BorderInner

            ' The intensity profile is resolved by family, the same lookup the resource helpers
            ' use.
            Dim intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile =
                DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            ' Base layer first: every later overlay blends over the body pixels drawn here.
            DrawCoolAcrylicBody(
                canvas,
                baseRect,
                resolvedRadius,
                dpi,
                fam,
                top,
                mid,
                bot,
                wash,
                borderOuter,
                If(drawRims, borderInner, SKColors.Transparent))

            ' Only Menu surfaces get this extra top highlight, drawn straight after the body.
            If fam = SurfaceFamily.Menu Then
                DrawCoolAcrylicTopEdgeHighlight(
                    canvas,
                    baseRect,
                    resolvedRadius,
                    dpi,
                    mid)
            End If

            ' Gloss needs a non-zero GlossA, sheen enabled and a positive sheen strength.
            ' ResolveCoolAcrylicTuning already sets GlossA to 0 when sheen is off.
            If coreTuning.GlossA > 0 AndAlso
               intensity.UseTopSheen AndAlso
               intensity.SheenStrength > 0.0F Then

                DrawCoolAcrylicTopGlossBand(
                    canvas,
                    baseRect,
                    resolvedRadius,
                    dpi,
                    mid,
                    wash,
                    ResolveTopGlossAlpha(coreTuning.GlossA, intensity),
                    intensity)
            End If

            ' The edge fade runs only with both a positive alpha and a positive size. The painter
            ' itself also skips it when the fade width would cover half the rect or more.
            If fxTuning.EdgeFadeAlpha > 0 AndAlso
               fxTuning.EdgeFadeSizeDip > 0.0F Then

                DrawCoolAcrylicEdgeFade(
                    canvas,
                    baseRect,
                    resolvedRadius,
                    dpi,
                    mid,
                    wash,
                    fxTuning.EdgeFadeAlpha,
                    fxTuning.EdgeFadeSizeDip,
                    fxTuning.EdgeFadeTopBoost)
            End If

            ' Grain needs both an alpha and a tile size; the tile size feeds the grain cache key.
            If coreTuning.GrainA > 0 AndAlso
               fxTuning.GrainTileDip > 0.0F Then

                DrawCoolAcrylicGrain(
                    canvas,
                    baseRect,
                    resolvedRadius,
                    dpi,
                    coreTuning.GrainA,
                    fxTuning.GrainTileDip)
            End If

            ' Darkens the bottom edge using the ShadeBotA alpha already scaled by anchor strength
            ' in ResolveCoolAcrylicTuning.
            If coreTuning.ShadeBotA > 0 Then
                DrawCoolAcrylicBottomInnerShade(
                    canvas,
                    baseRect,
                    resolvedRadius,
                    dpi,
                    mid,
                    coreTuning.ShadeBotA,
                    intensity)
            End If

            ' The stroke width is at least one device pixel. Example: StrokeDip 0.6 at dpi 1.25 is
            ' 0.75, which is raised to 1.
            Dim strokeW As Single = Math.Max(1.0F, fxTuning.StrokeDip * dpi)

            ' Rims are drawn last, so they sit above grain and shade.
            If drawRims AndAlso strokeW >= 0.75F Then
                DrawCoolAcrylicRims(
                    canvas,
                    baseRect,
                    resolvedRadius,
                    dpi,
                    mid,
                    borderOuter,
                    borderInner,
                    strokeW,
                    coreTuning.RimA,
                    intensity)
            End If

        End Sub

        ''' <summary>
        ''' Colour-based entry point shared by the core and by direct callers. It prepares the
        ''' cached shaders, then draws inside WithTranslatedLocalRect. The cached gradients run from
        ''' y = 0 down to the key height, so they line up with lr only when lr's top is at 0.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody(canvas As SKCanvas,
                                      baseRect As SKRect,
                                      radius As Single,
                                      dpi As Single,
                                      fam As SurfaceFamily,
                                      topCol As SKColor,
                                      midCol As SKColor,
                                      botCol As SKColor,
                                      wash As SKColor,
                                      borderOuter As SKColor,
                                      borderInner As SKColor)

            If _disposed OrElse canvas Is Nothing OrElse baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
                Return
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            Dim intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile =
                DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            ' This must run before the lambda because the lambda reads _bodyShader and
            ' _shineShader directly.
            EnsureCoolAcrylicShaders(baseRect, dpi, fam, topCol, midCol, botCol, wash)

            DRAVOLIOVisualPrimitivesPainter.WithTranslatedLocalRect(canvas, baseRect,
                Sub(lr As SKRect)

                    ' The shared body gradient is attached only for this one fill and cleared at
                    ' once. Otherwise later layers using _fill would inherit it.
                    _fill.Shader = _bodyShader
                    _fill.BlendMode = SKBlendMode.SrcOver
                    canvas.DrawRoundRect(lr, radius, radius, _fill)
                    _fill.Shader = Nothing

                    ' The glow sits between the body fill and the sheen, so the sheen screens over
                    ' the glow as well.
                    If intensity.UseBodyGlow AndAlso
                       intensity.BodyGlowStrength > 0.0F Then

                        DrawCoolAcrylicBodyGlow(canvas, lr, radius, intensity)
                    End If

                    If intensity.UseTopSheen AndAlso
                       intensity.SheenStrength > 0.0F Then

                        DrawCoolAcrylicTopSheen(canvas, lr, radius, dpi, intensity)
                    End If

                    ' The micro highlight and the vignette check their own intensity thresholds
                    ' and return when those are zero.
                    DrawCoolAcrylicTopEdgeMicroHighlight(canvas, lr, radius, dpi, midCol, intensity)
                    DrawCoolAcrylicInnerBottomVignette(canvas, lr, radius, botCol, intensity)
                    ' Border strokes use the profile strengths. A transparent inner colour means
                    ' only the outer stroke is drawn.
                    DrawCoolAcrylicBorderHierarchy(
                        canvas,
                        lr,
                        radius,
                        dpi,
                        borderOuter,
                        borderInner,
                        intensity.OuterBorderStrength,
                        intensity.InnerBorderStrength)
                End Sub)

        End Sub

        ''' <summary>
        ''' Passes both borders as transparent. The outer stroke still runs but with alpha 0 (0 ×
        ''' multiplier), and the inner stroke is skipped.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody_NoShadow(
                    canvas As SKCanvas,
                    baseRect As SKRect,
                    radius As Single,
                    dpi As Single,
                    fam As SurfaceFamily,
                    topCol As SKColor,
                    midCol As SKColor,
                    botCol As SKColor,
                    wash As SKColor)

            DrawCoolAcrylicBody(canvas, baseRect, radius, dpi, fam, topCol, midCol, botCol, wash,
                                 SKColors.Transparent,
                                 SKColors.Transparent)
        End Sub

        ' ── Cool acrylic shader cache ──────────────────────────────────────────────
        Private Sub EnsureCoolAcrylicShaders(baseRect As SKRect,
                                            dpi As Single,
                                            fam As SurfaceFamily,
                                            topCol As SKColor, midCol As SKColor, botCol As SKColor,
                                            wash As SKColor)
            ' Rebuilds the shaders when either is missing, the family changed, the size/dpi key
            ' differs, or the derived colours top1, mid0, bot1 or wash differ. Otherwise it keeps
            ' the current pair. The old shaders are disposed before the new ones replace them.
            Dim key As DRAVOLIOVisualPrimitivesPainter.SizeDpiKey = DRAVOLIOVisualPrimitivesPainter.BuildSizeDpiKey(baseRect, dpi)
            Dim intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile =
                DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)
            Dim recipe As AcrylicFamilyRecipe = ResolveAcrylicFamilyRecipe(fam)

            ' The five gradient colours run from top to bottom in the same order as
            ' recipe.BodyStops.
            Dim top1 As SKColor = ResolveTop1Color(topCol, midCol, wash, intensity, recipe)
            Dim top2 As SKColor = ResolveTop2Color(topCol, midCol, intensity, recipe)
            Dim mid0 As SKColor = midCol
            Dim bot2 As SKColor = ResolveBot2Color(midCol, botCol, intensity, recipe)
            Dim bot1 As SKColor = ResolveBot1Color(botCol, midCol, intensity, recipe)

            Dim colorKey As DRAVOLIOVisualPrimitivesPainter.AcrylicColorKey = DRAVOLIOVisualPrimitivesPainter.BuildAcrylicColorKey(
                top1, mid0, bot1, wash)

            Dim lastSizeKey As New DRAVOLIOVisualPrimitivesPainter.SizeDpiKey() With {.W = _lastW, .H = _lastH, .Dpi100 = _lastDpi100}
            Dim lastColorKey As New DRAVOLIOVisualPrimitivesPainter.AcrylicColorKey() With {
                .Top = _lastTop, .Mid = _lastMid, .Bot = _lastBot, .Wash = _lastWash}

            ' Any one of these differences triggers a rebuild. The last-key fields are updated
            ' only after both shaders exist, so a build that throws forces another try on the next
            ' call.
            If _bodyShader Is Nothing OrElse _shineShader Is Nothing OrElse
               _lastFam <> fam OrElse
               Not DRAVOLIOVisualPrimitivesPainter.SizeDpiKeyEquals(key, lastSizeKey) OrElse
               Not DRAVOLIOVisualPrimitivesPainter.AcrylicColorKeyEquals(colorKey, lastColorKey) Then
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_bodyShader)
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_shineShader)

                ' The gradient is vertical, from y = 0 to the key height, and Clamp repeats the
                ' end colours outside that span.
                _bodyShader = SKShader.CreateLinearGradient(
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(0.0F, CSng(key.H)),
                    New SKColor() {
                        top1,
                        top2,
                        mid0,
                        bot2,
                        bot1},
                    recipe.BodyStops,
                    SKShaderTileMode.Clamp)

                ' Worked example: key height 100, dpi 1, SheenHeightMul 1. The shine rect then
                ' spans y = 2 to 46, inset 2px on each side.
                Dim soft As Single = 2.0F * dpi
                Dim hiCut As Single = key.H * 0.46F * intensity.SheenHeightMul
                Dim rHi As New SKRect(soft, soft, key.W - soft, hiCut)

                Dim hiWash As SKColor = ColorMath.Mix(wash, midCol, recipe.ShineHiWashMix)
                Dim midWash As SKColor = ColorMath.Mix(midCol, wash, recipe.ShineMidWashMix)

                ' Each alpha is base + mul × SheenStrength, clamped to 0..255. Example: strength
                ' 0.5 gives 18 + 10 = 28 for the highlight and 7 + 5.5 = 12.5 for the middle,
                ' which rounds half to even to 12. Both are 0 when sheen is off.
                Dim aHi As Byte = If(intensity.UseTopSheen,
                    CByte(Math.Max(0, Math.Min(255, CInt(recipe.ShineHiBaseA + (recipe.ShineHiMulA * intensity.SheenStrength))))),
                    CByte(0))
                Dim aMd As Byte = If(intensity.UseTopSheen,
                    CByte(Math.Max(0, Math.Min(255, CInt(recipe.ShineMidBaseA + (recipe.ShineMidMulA * intensity.SheenStrength))))),
                    CByte(0))

                ' The colours fade from the high wash to the middle wash to transparent, using the
                ' recipe's ShineStops, from the top to the bottom of the shine rect.
                _shineShader = SKShader.CreateLinearGradient(
                    New SKPoint(rHi.Left, rHi.Top),
                    New SKPoint(rHi.Left, rHi.Bottom),
                    New SKColor() {
                        ColorMath.WithAlpha(hiWash, aHi),
                        ColorMath.WithAlpha(midWash, aMd),
                        Color.Core.Transparent},
                    recipe.ShineStops,
                    SKShaderTileMode.Clamp)

                ' The stored key describes the shaders just built and is compared on the next
                ' call.
                _lastW = key.W
                _lastH = key.H
                _lastDpi100 = key.Dpi100
                _lastFam = fam
                _lastTop = colorKey.Top
                _lastMid = colorKey.Mid
                _lastBot = colorKey.Bot
                _lastWash = colorKey.Wash
            End If
        End Sub

        ''' <summary>
        ''' Keeps a 64×64 noise bitmap and a tiled shader for it, keyed on dpi and tile size in
        ''' hundredths. If either value or either object differs, it disposes the old pair and
        ''' builds a new one.
        ''' </summary>
        Private Sub EnsureGrainCache(dpi As Single, grainTileDip As Single)
            Dim dpi100 As Integer = Math.Max(1, DRAVOLIOVisualPrimitivesPainter.ToDpi100(dpi))
            Dim tilePx As Single = grainTileDip * dpi
            Dim tilePx100 As Integer = Math.Max(1, CInt(tilePx * 100.0F))

            ' Fast path: both objects exist and both keys match.
            If _grainShader IsNot Nothing AndAlso _grainBmp IsNot Nothing AndAlso
               _grainLastDpi100 = dpi100 AndAlso
               _grainLastTilePx100 = tilePx100 Then
                Return
            End If

            ' Dispose failures are silenced on purpose so a new grain pair can still be built.
            Try
                If _grainShader IsNot Nothing Then
                    _grainShader.Dispose()
                End If
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try

            _grainShader = Nothing

            Try
                If _grainBmp IsNot Nothing Then
                    _grainBmp.Dispose()
                End If
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try

            _grainBmp = Nothing

            ' The keys are recorded before the bitmap is built. If the build throws, _grainShader
            ' stays Nothing, which fails the fast-path check on the next call and forces a
            ' rebuild.
            _grainLastDpi100 = dpi100
            _grainLastTilePx100 = tilePx100

            ' Only the scaling adapts to dpi and tile size; the bitmap itself is always 64×64.
            Dim w As Integer = 64
            Dim h As Integer = 64

            Dim bmp As New SKBitmap(w, h, SKColorType.Bgra8888, SKAlphaType.Premul)
            ' The fixed seed produces the same noise pattern on every rebuild, so grain does not
            ' shimmer when dpi changes.
            Dim rng As New Random(1337)

            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    ' Next(-6, 7) returns -6..6, so every pixel is an opaque grey from 122 to 134.
                    Dim d As Integer = rng.Next(-6, 7)
                    Dim c As Integer = 128 + d
                    If c < 0 Then c = 0
                    If c > 255 Then c = 255
                    bmp.SetPixel(x, y, New SKColor(CByte(c), CByte(c), CByte(c), 255))
                Next
            Next

            _grainBmp = bmp

            ' The matrix stretches the 64px tile to the requested tile size. Example: 32 dip at
            ' dpi 1.5 is 48px, a scale of 0.75. The 0.2 floor keeps a tile at least 12.8px wide.
            Dim targetW As Single = tilePx
            Dim targetH As Single = tilePx
            Dim sx As Single = targetW / CSng(w)
            Dim sy As Single = targetH / CSng(h)
            If sx < 0.2F Then sx = 0.2F
            If sy < 0.2F Then sy = 0.2F

            Dim m As SKMatrix = SKMatrix.CreateScale(sx, sy)
            ' Repeat tiling in both directions covers any rect size with the one bitmap.
            _grainShader = SKShader.CreateBitmap(_grainBmp, SKShaderTileMode.Repeat, SKShaderTileMode.Repeat, m)
        End Sub

        ''' <summary>
        ''' Draws a faint one-pixel line near the top edge, inset by half the radius on each side so
        ''' it stays inside the rounded corners. It is skipped when TopBandEmphasis is zero or
        ''' below.
        ''' </summary>
        Private Sub DrawCoolAcrylicTopEdgeMicroHighlight(canvas As SKCanvas,
                                                         lr As SKRect,
                                                         radius As Single,
                                                         dpi As Single,
                                                         midCol As SKColor,
                                                         intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If canvas Is Nothing OrElse lr.Width <= 1.0F OrElse lr.Height <= 1.0F OrElse intensity.TopBandEmphasis <= 0.0F Then
                Return
            End If

            ' The line sits at y = dpi, at least 0.5. With an emphasis of 1, its alpha is 12 + 18
            ' = 30.
            Dim lineY As Single = Math.Max(0.5F, dpi)
            Dim lineW As Single = Math.Max(1.0F, 0.95F * dpi)
            Dim alpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(12.0F + (intensity.TopBandEmphasis * 18.0F)))))
            Dim lineCol As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, midCol, 0.06F), alpha)

            _hairline.StrokeWidth = lineW
            _hairline.Color = lineCol
            _hairline.Shader = Nothing
            ' The line uses _hairline's stroke width and colour set just above; the rim painter
            ' later overwrites both.
            canvas.DrawLine(lr.Left + (radius * 0.5F), lineY, lr.Right - (radius * 0.5F), lineY, _hairline)
        End Sub

        ''' <summary>
        ''' Darkens the lower area with a radial gradient centred at 96% of the height, using
        ''' Multiply blending. The gradient is transparent out to 64% of its radius, so only the
        ''' outer band tints.
        ''' </summary>
        Private Sub DrawCoolAcrylicInnerBottomVignette(canvas As SKCanvas,
                                                       lr As SKRect,
                                                       radius As Single,
                                                       botCol As SKColor,
                                                       intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If canvas Is Nothing OrElse lr.Width <= 1.0F OrElse lr.Height <= 1.0F OrElse intensity.BottomAnchorStrength <= 0.0F Then
                Return
            End If

            ' Alpha is 10 + 16 × anchor strength; strength 1 gives 26.
            Dim alpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(10.0F + (intensity.BottomAnchorStrength * 16.0F)))))

            ' The radius is 90% of the larger side. On a wide rect this lets the dark ring reach
            ' the lower corners and sides.
            Using shader As SKShader = SKShader.CreateRadialGradient(
                    New SKPoint(lr.MidX, lr.Top + (lr.Height * 0.96F)),
                    Math.Max(lr.Width, lr.Height) * 0.9F,
                    New SKColor() {
                        SKColors.Transparent,
                        ColorMath.WithAlpha(ColorMath.Mix(botCol, SKColors.Black, 0.12F), alpha)},
                    New Single() {0.64F, 1.0F},
                    SKShaderTileMode.Clamp)

                ' A temporary paint is created and disposed for this layer, so the shared paints
                ' keep their state.
                Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .BlendMode = SKBlendMode.Multiply,
                        .Shader = shader}
                    canvas.DrawRoundRect(lr, radius, radius, paint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Adds a soft white radial highlight with Screen blending. The callers check UseBodyGlow
        ''' and a positive BodyGlowStrength first.
        ''' </summary>
        Private Sub DrawCoolAcrylicBodyGlow(canvas As SKCanvas,
                                            lr As SKRect,
                                            radius As Single,
                                            intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            Dim cx As Single = lr.MidX
            ' The centre moves from 36% of the height at emphasis 0 up to 24% at emphasis 1.
            Dim cy As Single = lr.Top + (lr.Height * (0.24F + (0.12F * (1.0F - intensity.TopBandEmphasis))))
            Dim glowRadius As Single = Math.Max(lr.Width, lr.Height) * (0.88F + (0.14F * intensity.BodyGlowStrength))
            ' The centre alpha is 8 + 18 × strength and the 46% stop alpha is 3 + 7 × strength.
            ' Strength 1 gives 26 and 10.
            Dim aCenter As Byte = CByte(Math.Max(0, Math.Min(255, CInt(8.0F + (18.0F * intensity.BodyGlowStrength)))))
            Dim aMid As Byte = CByte(Math.Max(0, Math.Min(255, CInt(3.0F + (7.0F * intensity.BodyGlowStrength)))))

            Using shader As SKShader = SKShader.CreateRadialGradient(
                    New SKPoint(cx, cy),
                    glowRadius,
                    New SKColor() {
                        New SKColor(255, 255, 255, aCenter),
                        New SKColor(255, 255, 255, aMid),
                        SKColors.Transparent},
                    New Single() {0.0F, 0.46F, 1.0F},
                    SKShaderTileMode.Clamp)

                ' The local shader is attached only for this draw, and _glow returns to no shader
                ' and SrcOver before the Using block disposes the shader.
                _glow.Shader = shader
                _glow.BlendMode = SKBlendMode.Screen
                canvas.DrawRoundRect(lr, radius, radius, _glow)
                _glow.Shader = Nothing
                _glow.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub

        ''' <summary>
        ''' Screens the cached shine gradient over the upper part of the body. The paint's alpha of
        ''' 255 × SheenStrength scales the shader output.
        ''' </summary>
        Private Sub DrawCoolAcrylicTopSheen(canvas As SKCanvas,
                                            lr As SKRect,
                                            radius As Single,
                                            dpi As Single,
                                            intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            Dim inset As Single = 2.0F * dpi
            ' The height is the larger of 46% of the rect and 12px × dpi, times SheenHeightMul,
            ' capped at the rect bottom. For small controls the 12px floor takes over.
            Dim sheenH As Single = Math.Max(lr.Height * 0.46F, 12.0F * dpi) * intensity.SheenHeightMul
            Dim sheenRect As New SKRect(lr.Left + inset, lr.Top + inset, lr.Right - inset, Math.Min(lr.Bottom, lr.Top + sheenH))

            _shine.Shader = _shineShader
            _shine.BlendMode = SKBlendMode.Screen
            ' Paint colour alpha modulates the gradient in Skia. Strength 0.5 gives alpha 128
            ' (127.5 rounds half to even).
            _shine.Color = New SKColor(255, 255, 255, CByte(Math.Max(0, Math.Min(255, CInt(255.0F * intensity.SheenStrength)))))

            Dim soft As Single = 2.0F * dpi
            Dim sheenRadius As Single = Math.Max(2.0F, radius - soft)
            canvas.DrawRoundRect(sheenRect, sheenRadius, sheenRadius, _shine)

            ' Color is restored to white, as well as shader and blend, so other users of _shine
            ' see an opaque paint.
            _shine.Shader = Nothing
            _shine.BlendMode = SKBlendMode.SrcOver
            _shine.Color = SKColors.White
        End Sub

        ''' <summary>
        ''' Strokes an outer border at inset 0 and, when the inner colour is not transparent, a
        ''' second border inset by one dpi unit. Each border keeps its own colour and has its alpha
        ''' scaled by its strength.
        ''' </summary>
        Private Sub DrawCoolAcrylicBorderHierarchy(canvas As SKCanvas,
                                                   baseRect As SKRect,
                                                   radius As Single,
                                                   dpi As Single,
                                                   borderOuter As SKColor,
                                                   borderInner As SKColor,
                                                   outerStrength As Single,
                                                   innerStrength As Single)

            If canvas Is Nothing OrElse baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
                Return
            End If

            ' The stroke width is 1.05 × dpi but never under one pixel. BuildStrokeRoundRectInfo
            ' turns it into the rect, radius and width to draw.
            Dim strokeW As Single = Math.Max(1.05F * dpi, 1.0F)

            ' Only when HasValue is true is there a stroke rect to draw.
            Dim outerInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 0.0F, strokeW)
            If outerInfo.HasValue Then
                _strokeOuter.IsAntialias = True
                _strokeOuter.StrokeWidth = outerInfo.StrokeWidth
                ' The alpha multiplier is 0.72 + 0.56 × strength. Example: alpha 100 at strength 1
                ' gives 128; strength 0.5 leaves the alpha unchanged.
                _strokeOuter.Color = ColorMath.WithAlpha(borderOuter,
                    CByte(Math.Max(0, Math.Min(255, CInt(borderOuter.Alpha * (0.72F + (outerStrength * 0.56F)))))))
                canvas.DrawRoundRect(outerInfo.Rect, outerInfo.Radius, outerInfo.Radius, _strokeOuter)
            End If

            ' The no-rims path passes a transparent inner colour, so this branch turns the inner
            ' stroke off.
            If borderInner.Alpha <> 0 Then
                Dim innerInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                    DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 1.0F * dpi, strokeW)
                If innerInfo.HasValue Then
                    _strokeInner.IsAntialias = True
                    _strokeInner.StrokeWidth = innerInfo.StrokeWidth
                    _strokeInner.Color = ColorMath.WithAlpha(borderInner,
                        CByte(Math.Max(0, Math.Min(255, CInt(borderInner.Alpha * (0.72F + (innerStrength * 0.56F)))))))
                    canvas.DrawRoundRect(innerInfo.Rect, innerInfo.Radius, innerInfo.Radius, _strokeInner)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Screens a vertical wash-tinted band over the top of the surface, clipped to the rounded
        ''' rect so the band's square corners do not show.
        ''' </summary>
        Private Sub DrawCoolAcrylicTopGlossBand(canvas As SKCanvas,
                                                r As SKRect,
                                                radiusPx As Single,
                                                dpi As Single,
                                                midCol As SKColor,
                                                wash As SKColor,
                                                topGlossAlpha As Byte,
                                                intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If topGlossAlpha = 0 OrElse intensity.SheenStrength <= 0.0F Then
                Return
            End If

            ' Example: height 200 at dpi 1 gives min(92, 36) = 36px. With SheenHeightMul 1 it is
            ' multiplied by 0.94, giving 33.84px.
            Dim bandH As Single = Math.Min(r.Height * 0.46F, 36.0F * dpi) * (0.94F + ((intensity.SheenHeightMul - 1.0F) * 0.72F))
            If bandH <= 1.0F Then
                Return
            End If

            Dim band As New SKRect(r.Left, r.Top, r.Right, r.Top + bandH)
            ' The top stop takes the full gloss alpha and the 24% stop takes 52% of it; the band
            ' ends transparent.
            Dim glossTop As SKColor = ColorMath.WithAlpha(ColorMath.Mix(wash, midCol, 0.28F + (intensity.TopBandEmphasis * 0.04F)), topGlossAlpha)
            Dim glossMid As SKColor = ColorMath.WithAlpha(ColorMath.Mix(midCol, wash, 0.12F + (intensity.TopBandEmphasis * 0.03F)),
                CByte(Math.Max(0, Math.Min(255, CInt(topGlossAlpha * 0.52F)))))

            ' The clip keeps the band inside the rounded corners.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    Using shader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(band.Left, band.Top),
                            New SKPoint(band.Left, band.Bottom),
                            New SKColor() {glossTop, glossMid, SKColors.Transparent},
                            New Single() {0.0F, 0.24F, 1.0F},
                            SKShaderTileMode.Clamp)

                        _fill.Shader = shader
                        _fill.Color = SKColors.White
                        _fill.BlendMode = SKBlendMode.Screen
                        canvas.DrawRect(band, _fill)
                        _fill.Shader = Nothing
                        _fill.BlendMode = SKBlendMode.SrcOver
                    End Using
                End Sub)
        End Sub

        ''' <summary>
        ''' Screens a strip on each edge that fades from the edge colour to transparent inward. The
        ''' strips overlap at the corners, so corners receive two passes.
        ''' </summary>
        Private Sub DrawCoolAcrylicEdgeFade(canvas As SKCanvas,
                                            r As SKRect,
                                            radiusPx As Single,
                                            dpi As Single,
                                            midCol As SKColor,
                                            wash As SKColor,
                                            edgeFadeAlpha As Byte,
                                            edgeFadeSizeDip As Single,
                                            edgeFadeTopBoost As Byte)

            Dim fadePx As Single = edgeFadeSizeDip * dpi
            ' Skipped when the fade is 1px or less, or when two fades would cover the full width
            ' or height.
            If fadePx <= 1.0F OrElse fadePx * 2.0F >= r.Width OrElse fadePx * 2.0F >= r.Height Then
                Return
            End If

            Dim baseAlpha As Integer = edgeFadeAlpha
            If baseAlpha <= 0 Then
                Return
            End If

            ' Example: base 20 with top boost 6 gives side alpha 20, top 26 and bottom 12. A base
            ' of 8 or less makes the bottom alpha 0, and the bottom strip is skipped.
            Dim sideA As Integer = Math.Max(0, Math.Min(255, baseAlpha))
            Dim topA As Integer = Math.Max(0, Math.Min(255, baseAlpha + edgeFadeTopBoost))
            Dim bottomA As Integer = Math.Max(0, Math.Min(255, Math.Max(0, baseAlpha - 8)))
            Dim edgeCol As SKColor = ColorMath.Mix(midCol, wash, 0.18F)

            ' All four strips are clipped to the rounded rect, and _fill goes back to SrcOver
            ' after the last strip.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    _fill.Shader = Nothing
                    _fill.BlendMode = SKBlendMode.Screen
                    _fill.Color = SKColors.White

                    Using leftShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(r.Left, r.Top),
                            New SKPoint(r.Left + fadePx, r.Top),
                            New SKColor() {ColorMath.WithAlpha(edgeCol, CByte(sideA)), SKColors.Transparent},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)
                        _fill.Shader = leftShader
                        canvas.DrawRect(New SKRect(r.Left, r.Top, r.Left + fadePx, r.Bottom), _fill)
                        _fill.Shader = Nothing
                    End Using

                    Using rightShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(r.Right - fadePx, r.Top),
                            New SKPoint(r.Right, r.Top),
                            New SKColor() {SKColors.Transparent, ColorMath.WithAlpha(edgeCol, CByte(sideA))},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)
                        _fill.Shader = rightShader
                        canvas.DrawRect(New SKRect(r.Right - fadePx, r.Top, r.Right, r.Bottom), _fill)
                        _fill.Shader = Nothing
                    End Using

                    Using topShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(r.Left, r.Top),
                            New SKPoint(r.Left, r.Top + fadePx),
                            New SKColor() {ColorMath.WithAlpha(edgeCol, CByte(topA)), SKColors.Transparent},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)
                        _fill.Shader = topShader
                        canvas.DrawRect(New SKRect(r.Left, r.Top, r.Right, r.Top + fadePx), _fill)
                        _fill.Shader = Nothing
                    End Using

                    ' A bottom alpha of 0 skips the strip; the other three strips are always
                    ' drawn.
                    If bottomA > 0 Then
                        Using bottomShader As SKShader = SKShader.CreateLinearGradient(
                                New SKPoint(r.Left, r.Bottom - fadePx),
                                New SKPoint(r.Left, r.Bottom),
                                New SKColor() {SKColors.Transparent, ColorMath.WithAlpha(edgeCol, CByte(bottomA))},
                                New Single() {0.0F, 1.0F},
                                SKShaderTileMode.Clamp)
                            _fill.Shader = bottomShader
                            canvas.DrawRect(New SKRect(r.Left, r.Bottom - fadePx, r.Right, r.Bottom), _fill)
                            _fill.Shader = Nothing
                        End Using
                    End If

                    _fill.BlendMode = SKBlendMode.SrcOver
                End Sub)
        End Sub

        ''' <summary>
        ''' Multiplies a thin dark band along the bottom edge, clipped to the rounded rect.
        ''' </summary>
        Private Sub DrawCoolAcrylicBottomInnerShade(canvas As SKCanvas,
                                                    r As SKRect,
                                                    radiusPx As Single,
                                                    dpi As Single,
                                                    midCol As SKColor,
                                                    innerShadeBottomAlpha As Byte,
                                                    intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If innerShadeBottomAlpha = 0 Then
                Return
            End If

            ' The alpha is the shade alpha times 0.58 + 0.34 × anchor strength. Example: 40 at
            ' strength 0.5 gives 40 × 0.75 = 30. A result of 0 skips the draw.
            Dim alpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(innerShadeBottomAlpha * (0.58F + (intensity.BottomAnchorStrength * 0.34F))))))
            If alpha = 0 Then
                Return
            End If

            Dim shadeCol As SKColor = ColorMath.WithAlpha(ColorMath.TowardBlack(midCol, 0.24F), alpha)

            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    ' The stops at 0.95 and 1.0 keep the darkening to the bottom 5% of the rect
                    ' height.
                    Using shader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(r.Left, r.Top),
                            New SKPoint(r.Left, r.Bottom),
                            New SKColor() {SKColors.Transparent, shadeCol},
                            New Single() {0.95F, 1.0F},
                            SKShaderTileMode.Clamp)

                        _fill.Shader = shader
                        _fill.Color = SKColors.White
                        _fill.BlendMode = SKBlendMode.Multiply
                        canvas.DrawRect(r, _fill)
                        _fill.Shader = Nothing
                        _fill.BlendMode = SKBlendMode.SrcOver
                    End Using
                End Sub)
        End Sub

        ''' <summary>
        ''' Overlays the cached noise tile with SoftLight blending, clipped to the rounded rect. The
        ''' paint alpha controls how strongly the noise shows.
        ''' </summary>
        Private Sub DrawCoolAcrylicGrain(canvas As SKCanvas,
                                         r As SKRect,
                                         radiusPx As Single,
                                         dpi As Single,
                                         grainAlpha As Byte,
                                         grainTileDip As Single)

            If grainAlpha = 0 Then
                Return
            End If

            ' The cache may rebuild here. If it ends without a shader, the layer is skipped rather
            ' than drawn without noise.
            EnsureGrainCache(dpi, grainTileDip)

            If _grainShader Is Nothing Then
                Return
            End If

            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    _fill.Shader = _grainShader
                    _fill.Color = New SKColor(255, 255, 255, grainAlpha)
                    ' SoftLight with mid-grey noise nudges the pixels beneath slightly lighter or
                    ' darker.
                    _fill.BlendMode = SKBlendMode.SoftLight
                    canvas.DrawRect(r, _fill)
                    _fill.Shader = Nothing
                    _fill.BlendMode = SKBlendMode.SrcOver
                End Sub)
        End Sub

        ''' <summary>
        ''' Strokes an outer rim and an optional inset inner rim with _hairline. When a colour is
        ''' transparent, the rim falls back to a colour derived from mid or to white.
        ''' </summary>
        Private Sub DrawCoolAcrylicRims(canvas As SKCanvas,
                                        r As SKRect,
                                        radiusPx As Single,
                                        dpi As Single,
                                        midCol As SKColor,
                                        borderOuter As SKColor,
                                        borderInner As SKColor,
                                        strokeW As Single,
                                        innerRimAlpha As Byte,
                                        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            Dim outerCol As SKColor = borderOuter
            ' A transparent outer border falls back to mid darkened, with alpha 88 before strength
            ' scaling.
            If outerCol.Alpha = 0 Then
                outerCol = ColorMath.WithAlpha(ColorMath.TowardBlack(midCol, 0.28F), 88.0F)
            End If

            ' The multiplier is 0.62 + 0.38 × strength. Example: alpha 88 at strength 0.5 gives 88
            ' × 0.81 = 71.28, which rounds to 71.
            Dim outerMul As Single = 0.62F + (intensity.OuterBorderStrength * 0.38F)
            outerCol = ColorMath.WithAlpha(outerCol, CByte(Math.Max(0, Math.Min(255, CInt(outerCol.Alpha * outerMul)))))

            ' The finally block restores the canvas to the saved count even if a stroke throws.
            Dim saveCount As Integer = canvas.Save()
            Try
                Dim outerInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                    DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(r, radiusPx, dpi, 0.0F, strokeW)
                If outerInfo.HasValue Then
                    _hairline.StrokeWidth = outerInfo.StrokeWidth
                    _hairline.IsAntialias = True
                    _hairline.Color = outerCol
                    canvas.DrawRoundRect(outerInfo.Rect, outerInfo.Radius, outerInfo.Radius, _hairline)
                End If

                ' The inner rim's alpha always comes from innerRimAlpha × (0.56 + 0.34 ×
                ' strength). Any alpha in borderInner is replaced, and a transparent borderInner
                ' turns the rim white.
                If innerRimAlpha > 0 Then
                    Dim innerInfo As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                        DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(r, radiusPx, dpi, Math.Max(1.0F * dpi, 1.0F), Math.Max(1.05F * dpi, 1.0F))
                    If innerInfo.HasValue Then
                        Dim innerCol As SKColor = borderInner
                        Dim innerMul As Single = 0.56F + (intensity.InnerBorderStrength * 0.34F)
                        ' A transparent inner border is drawn as white with the scaled rim alpha.
                        If innerCol.Alpha = 0 Then
                            innerCol = New SKColor(255, 255, 255, CByte(Math.Max(0, Math.Min(255, CInt(innerRimAlpha * innerMul)))))
                        Else
                            innerCol = ColorMath.WithAlpha(innerCol, CByte(Math.Max(0, Math.Min(255, CInt(innerRimAlpha * innerMul)))))
                        End If

                        _hairline.StrokeWidth = innerInfo.StrokeWidth
                        _hairline.Color = innerCol
                        canvas.DrawRoundRect(innerInfo.Rect, innerInfo.Radius, innerInfo.Radius, _hairline)
                    End If
                End If
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

        ''' <summary>
        ''' Screens a short white-ish gradient down from the top edge; the core calls it only for
        ''' Menu surfaces.
        ''' </summary>
        Friend Sub DrawCoolAcrylicTopEdgeHighlight(canvas As SKCanvas,
                                                   r As SKRect,
                                                   radiusPx As Single,
                                                   dpi As Single,
                                                   midCol As SKColor)

            If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return
            End If

            ' The height is the smaller of 8px × dpi and 22% of the rect. A result of 1px or less
            ' skips the layer.
            Dim fadeH As Single = Math.Min(8.0F * dpi, r.Height * 0.22F)
            If fadeH <= 1.0F Then
                Return
            End If

            ' The alpha is fixed at 30, unlike the profile-driven highlights elsewhere.
            Dim highlightCol As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, midCol, 0.08F), CByte(30))

            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    Using shader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(r.Left, r.Top),
                            New SKPoint(r.Left, r.Top + fadeH),
                            New SKColor() {highlightCol, SKColors.Transparent},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)

                        _fill.Shader = shader
                        _fill.Color = SKColors.White
                        _fill.BlendMode = SKBlendMode.Screen
                        canvas.DrawRect(New SKRect(r.Left, r.Top, r.Right, r.Top + fadeH), _fill)
                        _fill.BlendMode = SKBlendMode.SrcOver
                        _fill.Shader = Nothing
                    End Using
                End Sub)
        End Sub

    End Class
End Namespace
