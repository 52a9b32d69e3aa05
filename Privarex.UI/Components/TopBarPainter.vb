' Paints the application top bar with SkiaSharp: a layered drop shadow, a material surface or a
' local chrome fallback, a vertical glaze, a top accent strip, a sheen veil, inner edge lines, a
' bottom separator, and then either a centered logo or a left-aligned title. Render is the entry
' point. It first tries to draw a cached bitmap of the whole bar. On a cache miss it redraws the
' bar into an offscreen surface and stores a snapshot. If that fails, it paints straight onto the
' caller's canvas. The snapshot is keyed on theme stamp, dpi, bar rect, title, logo flag and
' normalized material key. The painter owns the cached image, the shared stroke paint, the shadow
' painter and the logo painter, and frees them all in Dispose.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Branding
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.TopBar.Theming
Imports Privarex.UI.Values

Namespace Components
''' <summary>
''' Vector paint for <see cref="DRAVOLIOTopBarComponent"/>: material-aware outer shadow, surface
''' chrome, vertical glaze, accent strip, sheen, inner edges, bottom separator, title/logo.
''' The static result is cached as an image and reused while its inputs are unchanged.
''' </summary>
Friend NotInheritable Class TopBarPainter
    Implements IDisposable

    ''' <summary>
    ''' Shared primitives painter supplied by the owner and not disposed here. It is only used for
    ''' the fallback chrome, when no material recipe draws the surface.
    ''' </summary>
    Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
    ''' <summary>
    ''' Owned helper painters. Dispose releases both of them.
    ''' </summary>
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
    Private ReadOnly _logo As New DravolioFalconLogoPainter()

    ' Dedicated uilevel stroke paint — avoids per-frame allocation.
    Private ReadOnly _strokePaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round
    }

    ''' <summary>
    ''' Snapshot of the fully painted bar, including its padded shadow margin. Nothing means there
    ''' is no usable cache.
    ''' </summary>
    Private _cachedStaticTopBarImage As SKImage
    ''' <summary>
    ''' Starts at Integer.MinValue. Validity is checked against the image first, so these starting
    ''' values never make an empty cache look valid.
    ''' </summary>
    Private _cachedStaticTopBarThemeStamp As Integer = Integer.MinValue
    Private _cachedStaticTopBarDpi As Single = 0.0F
    Private _cachedStaticTopBarRectPx As SKRect = SKRect.Empty
    Private _cachedStaticTopBarTitle As String = Nothing
    Private _cachedStaticTopBarShowLogo As Boolean
    Private _cachedStaticTopBarSurfaceMaterialKey As String = Nothing
    ''' <summary>
    ''' Canvas position where the snapshot's top-left corner is drawn. This is the padded, floored
    ''' bar origin.
    ''' </summary>
    Private _cachedStaticTopBarLeftPx As Single
    Private _cachedStaticTopBarTopPx As Single
    ''' <summary>
    ''' Snapshot size in pixels. ClearStaticTopBarCache resets it to zero, and zero is treated as
    ''' invalid.
    ''' </summary>
    Private _cachedStaticTopBarWidthPx As Integer
    Private _cachedStaticTopBarHeightPx As Integer

    ''' <summary>
    ''' Set once by Dispose. Render and the uncached path both check it, so a disposed painter draws
    ''' nothing.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' A primitives painter is required because the fallback chrome path cannot run without it.
    ''' </summary>
    Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter)
        If primitives Is Nothing Then
            Throw New ArgumentNullException(NameOf(primitives))
        End If
        _p = primitives
    End Sub

    ''' <param name="dpi">
    ''' Effective UI scale; normalized through <see cref="PixelSnap.SafeDpi"/> before use.
    ''' </param>
    Friend Sub Render(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        Optional timeSeconds As Single = 0.0F
    )
        ' Drawing is skipped for missing inputs, disabled items, and bars 1 px or less in either
        ' dimension.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse item Is Nothing Then Return
        If Not item.Enabled Then Return
        If item.BarRectPx.Width <= 1 OrElse item.BarRectPx.Height <= 1 Then Return

        ' Dpi is normalized here, before the cache lookup, so the dpi stored with the cache and
        ' the dpi compared against it use the same value.
        dpi = PixelSnap.SafeDpi(dpi)

        ' A hit blits the snapshot and returns. A miss whose rebuild fails falls through to direct
        ' painting for this frame.
        If TryDrawCachedStaticTopBar(canvas, ctx, contract, item, dpi, timeSeconds) Then
            Return
        End If

        ' The direct path draws with the item's own canvas coordinates, with no offset.
        RenderStaticTopBarUncached(canvas, ctx, contract, item, dpi, timeSeconds)
    End Sub

    ''' <summary>
    ''' Returns True only when the cached image was actually drawn. Render uses this to decide
    ''' whether to paint directly. Each call records either a hit or a miss in the frame
    ''' diagnostics.
    ''' </summary>
    Private Function TryDrawCachedStaticTopBar(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        timeSeconds As Single
    ) As Boolean
        If canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse item Is Nothing Then Return False
        If item.BarRectPx.Width <= 1 OrElse item.BarRectPx.Height <= 1 Then Return False

        If Not IsStaticTopBarCacheValid(ctx, item, dpi) Then
            ' The miss is recorded before the rebuild, so a failed rebuild still counts as a miss.
            DRAVOLIOFrameDiagnostics.RecordTopBarStaticCacheMiss()
            If Not RebuildStaticTopBarCache(ctx, contract, item, dpi, timeSeconds) Then
                Return False
            End If
        Else
            DRAVOLIOFrameDiagnostics.RecordTopBarStaticCacheHit()
        End If

        ' Guards against a rebuild that reported success without leaving an image.
        If _cachedStaticTopBarImage Is Nothing Then Return False

        ' The snapshot was rendered with the bar shifted by minus the stored origin. Drawing it at
        ' that origin puts every element back at its original canvas position.
        canvas.DrawImage(_cachedStaticTopBarImage, _cachedStaticTopBarLeftPx, _cachedStaticTopBarTopPx)

        Return True
    End Function

    ''' <summary>
    ''' Renders the bar into a transparent bitmap that is large enough for the bar plus its shadow.
    ''' It then snapshots that bitmap and records the cache key. It returns False, leaving the cache
    ''' empty, if the surface or the snapshot cannot be created.
    ''' </summary>
    Private Function RebuildStaticTopBarCache(
        ctx As DRAVOLIOThemeContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        timeSeconds As Single
    ) As Boolean
        ' The old image is released first. A failed rebuild therefore leaves no stale image
        ' behind, and the next frame misses and tries again.
        ClearStaticTopBarCache()

        If ctx Is Nothing OrElse contract Is Nothing OrElse item Is Nothing Then Return False
        If item.BarRectPx.Width <= 1 OrElse item.BarRectPx.Height <= 1 Then Return False

        ' Local surface coordinates keep the snapshot stable under window move/maximize.
        ' Preserve the same pixel grid/subpixel origin as the normal direct draw path; otherwise
        ' cached anti-aliased rounded clips can land differently after a color/glass change.
        Dim effectQuantizePad As Single = Math.Max(4.0F, 22.0F * PixelSnap.SafeDpi(dpi))
        ' The origin is floored and the far edge is ceiled, so the offset applied to the item is a
        ' whole number of pixels. With bar rect (10.3, 0, 410.7, 40) and a pad of 33, the origin
        ' becomes (-23, -33) and the bitmap is 467 x 106. The bar lands at x 33.3, keeping its .3
        ' subpixel phase.
        Dim barLeft As Single = CSng(Math.Floor(item.BarRectPx.Left - effectQuantizePad))
        Dim barTop As Single = CSng(Math.Floor(item.BarRectPx.Top - effectQuantizePad))
        Dim barRight As Single = CSng(Math.Ceiling(item.BarRectPx.Right + effectQuantizePad))
        Dim barBottom As Single = CSng(Math.Ceiling(item.BarRectPx.Bottom + effectQuantizePad))
        ' Each dimension is clamped to at least 1 px so that SKImageInfo never receives a zero
        ' size.
        Dim bmpW As Integer = Math.Max(1, CInt(Math.Ceiling(barRight - barLeft)))
        Dim bmpH As Integer = Math.Max(1, CInt(Math.Ceiling(barBottom - barTop)))

        Dim localItem As TopBarItem = Nothing
        ' The bar, drag, title and logo rects are shifted into bitmap-local coordinates. The cache
        ' key below still uses the unshifted bar rect.
        localItem = CloneTopBarItemWithOffset(item, -barLeft, -barTop)

        ' Uses premultiplied BGRA. The surface is cleared to transparent so the shadow margin
        ' blends over whatever lies under the bar when the snapshot is drawn.
        Using surface As SKSurface = SKSurface.Create(New SKImageInfo(bmpW, bmpH, SKColorType.Bgra8888, SKAlphaType.Premul))
            If surface Is Nothing OrElse surface.Canvas Is Nothing Then Return False
            surface.Canvas.Clear(SKColors.Transparent)
            RenderStaticTopBarUncached(surface.Canvas, ctx, contract, localItem, dpi, timeSeconds)
            ' Pending drawing is flushed before Snapshot, and the snapshot is taken while the
            ' surface is still alive inside the Using block.
            surface.Canvas.Flush()
            Dim image As SKImage = surface.Snapshot()
            If image Is Nothing Then Return False
            _cachedStaticTopBarImage = image
        End Using

        _cachedStaticTopBarLeftPx = barLeft
        _cachedStaticTopBarTopPx = barTop
        ' The key is stored only after a successful snapshot. A Nothing title is stored as an
        ' empty string, and the material key is stored in normalized form to match the comparison
        ' in IsStaticTopBarCacheValid.
        _cachedStaticTopBarThemeStamp = ctx.ThemeStamp
        _cachedStaticTopBarDpi = dpi
        _cachedStaticTopBarRectPx = item.BarRectPx
        _cachedStaticTopBarTitle = If(item.Title, String.Empty)
        _cachedStaticTopBarShowLogo = item.ShowLogo
        _cachedStaticTopBarSurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(item.SurfaceMaterialKey)
        _cachedStaticTopBarWidthPx = bmpW
        _cachedStaticTopBarHeightPx = bmpH
        Return True
    End Function

    ''' <summary>
    ''' The cache is valid only if an image exists and every recorded input still matches. Dpi and
    ''' rect edges match within 0.001, the title matches exactly, and the normalized material key
    ''' matches ignoring case. Hover state and the drag, title and logo rects are not part of the
    ''' key.
    ''' </summary>
    Private Function IsStaticTopBarCacheValid(
        ctx As DRAVOLIOThemeContext,
        item As TopBarItem,
        dpi As Single
    ) As Boolean
        If _cachedStaticTopBarImage Is Nothing Then Return False
        If ctx Is Nothing OrElse item Is Nothing Then Return False
        If _cachedStaticTopBarThemeStamp <> ctx.ThemeStamp Then Return False
        If Not NearlyEqual(_cachedStaticTopBarDpi, dpi) Then Return False
        If Not RectsEqual(_cachedStaticTopBarRectPx, item.BarRectPx) Then Return False
        If Not String.Equals(_cachedStaticTopBarTitle, If(item.Title, String.Empty), StringComparison.Ordinal) Then Return False
        If _cachedStaticTopBarShowLogo <> item.ShowLogo Then Return False
        If Not String.Equals(_cachedStaticTopBarSurfaceMaterialKey, DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(item.SurfaceMaterialKey), StringComparison.OrdinalIgnoreCase) Then Return False
        If _cachedStaticTopBarWidthPx <= 0 OrElse _cachedStaticTopBarHeightPx <= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Copies the fields the painter reads, moving each rect by the given offset. A Nothing source
    ''' yields a default item.
    ''' </summary>
    Private Shared Function CloneTopBarItemWithOffset(source As TopBarItem, offsetX As Single, offsetY As Single) As TopBarItem
        Dim result As New TopBarItem()
        If source Is Nothing Then Return result

        result.Title = source.Title
        result.Enabled = source.Enabled
        result.IsHoveringDragZone = source.IsHoveringDragZone
        result.ShowLogo = source.ShowLogo
        result.SurfaceMaterialKey = source.SurfaceMaterialKey
        result.BarRectPx = OffsetRect(source.BarRectPx, offsetX, offsetY)
        result.DragRectPx = OffsetRect(source.DragRectPx, offsetX, offsetY)
        result.TitleRectPx = OffsetRect(source.TitleRectPx, offsetX, offsetY)
        result.LogoRectPx = OffsetRect(source.LogoRectPx, offsetX, offsetY)
        Return result
    End Function

    Private Shared Function OffsetRect(rect As SKRect, offsetX As Single, offsetY As Single) As SKRect
        ' Rects equal to SKRect.Empty are left untouched, so an unset rect is not turned into a
        ' non-empty zero-size rect at the offset position.
        If rect.IsEmpty Then Return rect
        Return New SKRect(rect.Left + offsetX, rect.Top + offsetY, rect.Right + offsetX, rect.Bottom + offsetY)
    End Function

    Private Shared Function RectsEqual(a As SKRect, b As SKRect) As Boolean
        Return NearlyEqual(a.Left, b.Left) AndAlso
               NearlyEqual(a.Top, b.Top) AndAlso
               NearlyEqual(a.Right, b.Right) AndAlso
               NearlyEqual(a.Bottom, b.Bottom)
    End Function

    ''' <summary>
    ''' The 0.001 tolerance absorbs float noise. For example, bar lefts of 10.3 and 10.3004 compare
    ''' equal, but 10.3 and 10.302 do not.
    ''' </summary>
    Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
        Return Math.Abs(a - b) < 0.001F
    End Function

    ''' <summary>
    ''' Disposal errors are swallowed so that clearing cannot throw during a rebuild or Dispose. The
    ''' other key fields are left as they are, which is harmless because validity checks for the
    ''' image first.
    ''' </summary>
    Private Sub ClearStaticTopBarCache()
        If _cachedStaticTopBarImage IsNot Nothing Then
            Try
                _cachedStaticTopBarImage.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(ClearStaticTopBarCache))
            End Try
            _cachedStaticTopBarImage = Nothing
            _cachedStaticTopBarSurfaceMaterialKey = Nothing
            _cachedStaticTopBarWidthPx = 0
            _cachedStaticTopBarHeightPx = 0
        End If
    End Sub

    ''' <summary>
    ''' Performs the full paint sequence, in back-to-front order, on whichever canvas it receives.
    ''' Both the direct path and the cache rebuild use it. Each later layer draws over the earlier
    ''' ones.
    ''' </summary>
    Private Sub RenderStaticTopBarUncached(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        timeSeconds As Single
    )
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse item Is Nothing Then Return
        ' Runs before the enabled and size guards, so it happens for every call that gets past the
        ' first null and disposed check.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOTopBarComponent)(
            "TopBarPainter",
            contract,
            New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text}).RequireAnyLayer(New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text})

        If Not item.Enabled Then Return
        If item.BarRectPx.Width <= 1 OrElse item.BarRectPx.Height <= 1 Then Return
        ' Normalized again because RebuildStaticTopBarCache passes its dpi through here as well.
        dpi = PixelSnap.SafeDpi(dpi)

        Dim theme As IMASAppTheme = ctx.Theme
        If theme Is Nothing Then Return
        ' The top bar colors come from the theme's TopBar family. If there is no app theme or no
        ' top bar theme, nothing is drawn.
        Dim tbTheme As IMASTopBarTheme = DRAVOLIOAppThemeContracts.Families(theme).TopBar
        If tbTheme Is Nothing Then Return
        ' This intensity profile, chosen by the contract's surface family, scales the alphas, band
        ' heights and insets of every layer below.
        Dim glassIntensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

        Dim ringM As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

        ' Bar geometry.
        Dim barRectSurface As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(item.BarRectPx, ringM)
        If barRectSurface.Width <= 1 OrElse barRectSurface.Height <= 1 Then Return
        Dim barMorphT As Single = 0.0F
        Dim shadowSpec As DRAVOLIOLayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(contract)

        ' ── 1. Multi-layer drop shadow beneath the full panel bounds. ───────

        _shadow.DrawLayeredShadow(canvas, barRectSurface, barMorphT, dpi, tbTheme.ShadowBase, shadowSpec)

        ' ── 2. Current chrome fx: material recipe, then the small local painter primitive. ────
        Dim fxSpec As DRAVOLIOVisualPrimitivesPainter.BarChromeFxSpec
        ' These values feed only the fallback DrawBarChromeFx call. The mixes are small. For
        ' example, a TopBandEmphasis of 0.5 moves the top lift 0.028 + 0.019 = 0.047 toward white.
        fxSpec.TopLift = ColorMath.Mix(tbTheme.BarTopLift, SKColors.White, 0.028F + glassIntensity.TopBandEmphasis * 0.038F)
        fxSpec.Sheen = ColorMath.Mix(tbTheme.BarSheen, tbTheme.InnerHighlightBase, 0.06F + glassIntensity.SheenStrength * 0.06F)
        fxSpec.Base = tbTheme.BarBase
        fxSpec.BottomShade = ColorMath.Mix(tbTheme.BarBottomShade, ColorMath.TowardBlack(tbTheme.BarBottomShade, 0.12F), 0.06F + glassIntensity.BottomAnchorStrength * 0.14F)
        fxSpec.InnerHighlightBase = tbTheme.InnerHighlightBase
        fxSpec.InnerShadowBase = tbTheme.InnerShadowBase
        fxSpec.ShadowBase = tbTheme.ShadowBase
        fxSpec.BulgeAlpha = ResolveBulgeAlpha(glassIntensity)
        fxSpec.SpecularAlpha = ResolveSpecularAlpha(glassIntensity)
        fxSpec.ShadowAlpha = ResolveShadowAlpha(glassIntensity)
        fxSpec.SpecularBandHDip = ResolveSpecularBandDip(glassIntensity)
        fxSpec.SpecularTopPadDip = ResolveSpecularTopPadDip(glassIntensity)
        fxSpec.ShadowDyDip = 2.6F
        fxSpec.ShadowSigmaDip = 4.4F
        fxSpec.ShadowCasterHDip = 1.7F

        ' Material surface recipe. Missing/unknown material falls back to the
        ' painter-local topbar chrome below.
        If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawTopBarSurface(canvas, ctx, barRectSurface, item.SurfaceMaterialKey, dpi, 0.0F, 1.0F, 5, 4, DRAVOLIOSurfaceFrameStrength.Level4) Then
            ' Runs only when the material gateway reports that it did not draw a surface.
            _p.DrawBarChromeFx(canvas, barRectSurface, dpi, contract, fxSpec, 0.0F)
        End If
        ' Gentle bottom anchor so the chrome reads as grounded rather than merely shaded.
        DrawVerticalGlaze(canvas, barRectSurface, tbTheme)

        ' ── 3. Top accent strip along the very top ────────────────────────────────
        DrawTopAccentStrip(canvas, barRectSurface, ringM, dpi, tbTheme, glassIntensity)
        ' The sheen veil follows the accent strip, so the strip's top edge shows through the
        ' veil's most opaque start.
        DrawSheenVeil(canvas, barRectSurface, tbTheme, glassIntensity)
        DrawArchitecturalInnerEdge(canvas, barRectSurface, ringM, dpi, tbTheme, glassIntensity)

        ' ── 4. Bottom separator ────────────────────────────────────────────
        DrawBottomSeparator(canvas, barRectSurface, ringM, dpi, tbTheme, glassIntensity)

        ' ── 5. Logo (if enabled) — on top of everything ───────────────────
        If item.ShowLogo Then
            ' The logo and the title are exclusive. Showing the logo suppresses the title
            ' entirely.
            DrawCenteredLogo(canvas, item, ringM)
        Else
            ' ── 6. Title text ────────
            DrawTitle(canvas, ctx, item, ringM, dpi, tbTheme, glassIntensity)
        End If
    End Sub

    ''' <summary>
    ''' The logo rect is snapped like the bar rect. If it is 1 px or less in either dimension,
    ''' before or after snapping, the logo is skipped.
    ''' </summary>
    Private Sub DrawCenteredLogo(canvas As SKCanvas, item As TopBarItem, ringM As DRAVOLIOSurfaceInteractionRing.Metrics)
        If canvas Is Nothing OrElse item Is Nothing Then Return
        Dim logoBase As SKRect = item.LogoRectPx
        If logoBase.Width <= 1 OrElse logoBase.Height <= 1 Then Return
        Dim logoRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(logoBase, ringM)
        If logoRect.Width <= 1 OrElse logoRect.Height <= 1 Then Return
        _logo.Draw(canvas, logoRect)
    End Sub

    ''' <summary>Subtle gradient for a gentle bottom “grounding” on top of the main fill.</summary>
    Private Sub DrawVerticalGlaze(canvas As SKCanvas,
                                  barRect As SKRect,
                                  tbTheme As IMASTopBarTheme)
        If canvas Is Nothing OrElse barRect.Width <= 1 OrElse barRect.Height <= 1 Then Return

        ' A three-stop vertical gradient: a slightly whitened top lift at 0, the base color at
        ' mid-height, and the bottom shade mixed 8% toward the shadow color at 1. Clamp tiling
        ' holds the end colors outside the bar.
        Using paint As New SKPaint()
            paint.IsAntialias = True
            paint.IsDither = True
            Dim topLift As SKColor = ColorMath.Mix(tbTheme.BarTopLift, SKColors.White, 0.06F)
            Dim mid As SKColor = tbTheme.BarBase
            Dim bottom As SKColor = ColorMath.Mix(tbTheme.BarBottomShade, tbTheme.ShadowBase, 0.08F)
            paint.Shader = SKShader.CreateLinearGradient(
                New SKPoint(0.0F, barRect.Top),
                New SKPoint(0.0F, barRect.Bottom),
                New SKColor() {topLift, mid, bottom},
                New Single() {0.0F, 0.5F, 1.0F},
                SKShaderTileMode.Clamp
            )
            canvas.DrawRect(barRect, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a thin band of semi-opaque whitened sheen color along the top edge.
    ''' </summary>
    Private Sub DrawTopAccentStrip(canvas As SKCanvas,
                                   barRect As SKRect,
                                   ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
                                   dpi As Single,
                                   tbTheme As IMASTopBarTheme,
                                   intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
        If canvas Is Nothing OrElse barRect.Width <= 1 OrElse barRect.Height <= 1 Then Return

        ' The band height is at least 1 px. For example, TopBandEmphasis 0.5 at dpi 1 gives (1.1 +
        ' 0.45) x 1 = 1.55 px. Only the bottom edge is snapped to the grid; the top reuses the
        ' already snapped bar top.
        Dim topBandH As Single = Math.Max(1.0F, (1.1F + intensity.TopBandEmphasis * 0.9F) * dpi)
        Dim bandTop As Single = barRect.Top
        Dim bandBottom As Single = PixelSnap.Snap(barRect.Top + topBandH, ringM.SnapStepPx)

        Dim topBand As SKColor =
            ColorMath.Mix(tbTheme.BarSheen, SKColors.White, 0.22F).WithAlpha(150)

        Using p As New SKPaint()
            p.IsAntialias = True
            p.Color = topBand
            canvas.DrawRect(New SKRect(barRect.Left, bandTop, barRect.Right, bandBottom), p)
        End Using
    End Sub

    ''' <summary>
    ''' Fades a whitened sheen from alpha 102 at the bar top to transparent.
    ''' </summary>
    Private Sub DrawSheenVeil(canvas As SKCanvas,
                              barRect As SKRect,
                              tbTheme As IMASTopBarTheme,
                              intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
        If canvas Is Nothing OrElse barRect.Width <= 1 OrElse barRect.Height <= 1 Then Return

        ' The veil covers about 34–40% of the bar height, with a minimum of 6 px. For example, a
        ' 40 px bar with SheenStrength 0.5 gets 40 x 0.37 = 14.8 px.
        Dim sheenBandH As Single = Math.Max(6.0F, barRect.Height * (0.34F + intensity.SheenStrength * 0.06F))
        Dim sheenLift As SKColor = ColorMath.Mix(tbTheme.BarSheen, SKColors.White, 0.08F).WithAlpha(102)
        Dim sheenFalloff As SKColor = SKColors.Transparent

        Using sheenPaint As New SKPaint()
            sheenPaint.IsAntialias = True
            sheenPaint.IsDither = True
            sheenPaint.Shader = SKShader.CreateLinearGradient(
                New SKPoint(0.0F, barRect.Top),
                New SKPoint(0.0F, barRect.Top + sheenBandH),
                New SKColor() {sheenLift, sheenFalloff},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp
            )
            canvas.DrawRect(New SKRect(barRect.Left, barRect.Top, barRect.Right, barRect.Top + sheenBandH), sheenPaint)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a faint highlight line just below the top edge and a faint shadow line just above the
    ''' bottom edge. Both use the shared stroke paint.
    ''' </summary>
    Private Sub DrawArchitecturalInnerEdge(canvas As SKCanvas,
                                           barRect As SKRect,
                                           ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
                                           dpi As Single,
                                           tbTheme As IMASTopBarTheme,
                                           intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
        If canvas Is Nothing OrElse barRect.Width <= 1 OrElse barRect.Height <= 1 Then Return

        ' The highlight alpha grows with emphasis and sheen. For example, 0.5 for both gives 14 +
        ' 4 + 3 = 21. It is clamped to the byte range before CByte.
        Dim edgeInsetY As Single = (ResolveInnerEdgeInsetDip(intensity) * dpi)
        Dim highlightY As Single = PixelSnap.Snap(barRect.Top + edgeInsetY, ringM.SnapStepPx)
        Dim highlightAlpha As Integer = CInt(14.0F + intensity.TopBandEmphasis * 8.0F + intensity.SheenStrength * 6.0F)
        highlightAlpha = Math.Max(0, Math.Min(255, highlightAlpha))
        If highlightAlpha > 0 Then
            ' The shared stroke paint keeps the width and color from its previous use. Each line
            ' therefore sets both before drawing.
            _strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
            _strokePaint.Color = ColorMath.Mix(tbTheme.InnerHighlightBase, SKColors.White, 0.12F).WithAlpha(CByte(highlightAlpha))
            canvas.DrawLine(barRect.Left, highlightY, barRect.Right, highlightY, _strokePaint)
        End If

        ' The shadow line sits 1.2 units times dpi above the bottom, with a minimum of 1 px, and
        ' is then snapped to the grid.
        Dim shadowInsetY As Single = Math.Max(1.2F * dpi, 1.0F)
        Dim shadowY As Single = PixelSnap.Snap(barRect.Bottom - shadowInsetY, ringM.SnapStepPx)
        Dim shadowAlpha As Integer = CInt(13.0F + intensity.BottomAnchorStrength * 8.0F)
        shadowAlpha = Math.Max(0, Math.Min(255, shadowAlpha))
        If shadowAlpha > 0 Then
            _strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
            _strokePaint.Color = ColorMath.Mix(tbTheme.InnerShadowBase, tbTheme.ShadowBase, 0.18F).WithAlpha(CByte(shadowAlpha))
            canvas.DrawLine(barRect.Left, shadowY, barRect.Right, shadowY, _strokePaint)
        End If
    End Sub

    ''' <summary>
    ''' Draws one stroke along the bottom edge, with alpha and thickness scaled by the border and
    ''' anchor strengths.
    ''' </summary>
    Private Sub DrawBottomSeparator(canvas As SKCanvas,
                                    barRect As SKRect,
                                    ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
                                    dpi As Single,
                                    tbTheme As IMASTopBarTheme,
                                    intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
        If canvas Is Nothing OrElse barRect.Width <= 1 OrElse barRect.Height <= 1 Then Return

        Dim sepA As Integer = 44
        ' The base alpha of 44 is scaled. For example, InnerBorderStrength 0.5 and
        ' BottomAnchorStrength 0.5 give 44 x (0.9 + 0.11 + 0.04) = 46.2, which CInt rounds to 46.
        ' The result is clamped to 0–255, and a zero alpha skips the line.
        sepA = CInt(sepA * (0.9F + intensity.InnerBorderStrength * 0.22F + intensity.BottomAnchorStrength * 0.08F))
        sepA = Math.Max(0, Math.Min(255, sepA))
        If sepA = 0 Then Return

        Dim bottomSepThicknessPx As Single = Math.Max(1.0F, 1.0F * dpi)
        bottomSepThicknessPx *= (0.98F + intensity.InnerBorderStrength * 0.08F)
        ' Moving the center up by half the thickness keeps the stroke inside the bar. At dpi 2
        ' with InnerBorderStrength 0.5, the thickness is 2 x 1.02 = 2.04, so the center sits 1.02
        ' px above the bottom before snapping.
        Dim separatorY As Single = barRect.Bottom - (bottomSepThicknessPx / 2.0F)
        separatorY = PixelSnap.Snap(separatorY, ringM.SnapStepPx)

        _strokePaint.StrokeWidth = bottomSepThicknessPx
        _strokePaint.Color = ColorMath.Mix(tbTheme.BottomSeparator, tbTheme.ShadowBase, 0.05F).WithAlpha(CByte(sepA))
        ' The side inset is always zero, so the separator spans the full width.
        Dim sideInset As Single = Math.Max(0.0F, 0.0F * dpi)
        canvas.DrawLine(barRect.Left + sideInset, separatorY, barRect.Right - sideInset, separatorY, _strokePaint)
    End Sub

    ''' <summary>
    ''' Each alpha resolver clamps its result to 0–255 before CByte, because CByte throws
    ''' OverflowException on out-of-range values. For example, BodyGlowStrength 1 gives 54 + 30 =
    ''' 84.
    ''' </summary>
    Private Shared Function ResolveBulgeAlpha(intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
        Dim alpha As Integer = CInt(54.0F + intensity.BodyGlowStrength * 30.0F)
        Return CByte(Math.Max(0, Math.Min(255, alpha)))
    End Function

    Private Shared Function ResolveSpecularAlpha(intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
        Dim alpha As Integer = CInt(44.0F + intensity.SheenStrength * 34.0F)
        Return CByte(Math.Max(0, Math.Min(255, alpha)))
    End Function

    Private Shared Function ResolveShadowAlpha(intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
        Dim alpha As Integer = CInt(24.0F + intensity.BottomAnchorStrength * 14.0F)
        Return CByte(Math.Max(0, Math.Min(255, alpha)))
    End Function

    ''' <summary>
    ''' Returns a value in dips, not pixels. For example, SheenHeightMul 1 gives 12.2 + 2.8 = 15.0.
    ''' </summary>
    Private Shared Function ResolveSpecularBandDip(intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Single
        Return 12.2F + intensity.SheenHeightMul * 2.8F
    End Function

    Private Shared Function ResolveSpecularTopPadDip(intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Single
        Return 1.0F + intensity.TopBandEmphasis * 0.65F
    End Function

    Private Shared Function ResolveInnerEdgeInsetDip(intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Single
        Return 1.0F + intensity.TopBandEmphasis * 0.55F
    End Function

    ''' <summary>
    ''' Draws the trimmed title left-aligned in the Caption style. The glow, highlight and shadow
    ''' colors are derived from the theme and the intensity profile. A missing or blank title, or a
    ''' title rect of 2 px or less after snapping, draws nothing.
    ''' </summary>
    Private Sub DrawTitle(canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          item As TopBarItem,
                          ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
                          dpi As Single,
                          tbTheme As IMASTopBarTheme,
                          intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
        Dim titleBase As SKRect = item.TitleRectPx
        If titleBase.Width <= 1 OrElse titleBase.Height <= 1 Then Return

        Dim title As String = If(item.Title, String.Empty).Trim()
        If title.Length = 0 Then Return
        dpi = PixelSnap.SafeDpi(dpi)

        Dim titleRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(titleBase, ringM)
        If titleRect.Width <= 2 OrElse titleRect.Height <= 2 Then Return
        Dim titleTextAlpha As Integer = 252
        ' The near-opaque base of 252 is nudged upward. For example, TopBandEmphasis 0.5 gives
        ' 254.52, which CInt rounds to 255. TopBandEmphasis 1 gives 257, which the clamp then caps
        ' at 255.
        titleTextAlpha = CInt(titleTextAlpha * (1.0F + intensity.TopBandEmphasis * 0.02F))
        titleTextAlpha = Math.Max(0, Math.Min(255, titleTextAlpha))

        Dim titleColor As SKColor =
            ColorMath.Mix(tbTheme.TitleText, tbTheme.InnerHighlightBase, 0.03F)

        Dim titleColorWithAlpha As SKColor = titleColor.WithAlpha(CByte(titleTextAlpha))
        Dim titleGlowAlpha As Integer = 22
        ' The glow alpha of 22 is scaled. For example, both strengths at 0.5 give 22 x 0.9 = 19.8,
        ' which rounds to 20.
        titleGlowAlpha = CInt(titleGlowAlpha * (0.8F + intensity.TopBandEmphasis * 0.16F + intensity.BottomAnchorStrength * 0.04F))
        titleGlowAlpha = Math.Max(0, Math.Min(255, titleGlowAlpha))
        ' The highlight and shadow tints sit roughly halfway between the title color and the
        ' inner-highlight or shadow color respectively.
        Dim titleHighlight As SKColor =
            ColorMath.Mix(tbTheme.TitleText, tbTheme.InnerHighlightBase, 0.52F + intensity.TopBandEmphasis * 0.06F)
        Dim titleShadow As SKColor =
            ColorMath.Mix(tbTheme.TitleText, tbTheme.ShadowBase, 0.54F + intensity.BottomAnchorStrength * 0.06F)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            title,
            titleRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
            titleColorWithAlpha,
            TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, 18, CByte(titleGlowAlpha), 0.55F, titleHighlight, titleShadow)
    End Sub

#Region "IDisposable"

    ''' <summary>
    ''' _disposed is set first so that repeat calls and later Render calls return early. The cache
    ''' is cleared next, then each owned resource is disposed in its own Try block, so one failure
    ''' does not stop the others from being released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ClearStaticTopBarCache()
        Try
            _strokePaint.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try
        Try
            _shadow.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try
        Try
            _logo.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try
    End Sub

#End Region

End Class

End Namespace
