' Holds the disposable state behind the shadow painter. There are three independent bitmap caches:
' a single outer shadow, a two-layer shadow and a two-layer card shadow. Reusable paints draw into
' them, and colour functions turn a theme into a dark, low-saturation shadow tint. Each cache is a
' blurred rounded rectangle rendered once into an offscreen image padded on every side, stored
' with the parameter values it was built from. An Ensure method compares fresh keys with those
' values and calls the matching Rebuild only when one differs. Dispose releases the images and
' paints; after it, the instance draw methods return without drawing.
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.Color

Namespace Rendering
Partial Friend NotInheritable Class DRAVOLIOShadowPainter
    Implements IDisposable

    ''' <summary>
    ''' Makes Dispose idempotent and is checked by every instance draw method, so nothing touches
    ''' released paints.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' These paints are reused across calls: _buildFill for the outer cache, _tmpFill for both the
    ''' layered and card caches, and _haloPaint for the inner halo. Their colour, blend mode and
    ''' mask filter are set on each use and the mask filter is cleared afterwards, so calls on one
    ''' instance share them and must not overlap.
    ''' </summary>
    Private ReadOnly _buildFill As SKPaint = New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
    Private ReadOnly _haloPaint As SKPaint = New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round}
    Private ReadOnly _tmpFill As SKPaint = New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

    ''' <summary>
    ''' Outer cache: the image, its padding and the key values it was built from. The image is drawn
    ''' at the target rect's origin minus _pad. Dpi, radius, sigma and offset keys are stored times
    ''' 100 and rounded, so changes below a hundredth do not trigger a rebuild. A key of -1 never
    ''' matches a real one, and a null image forces the first build anyway.
    ''' </summary>
    Private _img As SKImage = Nothing
    Private _pad As Integer = 0
    Private _offsetY As Integer = 0
    Private _lastW As Integer = -1
    Private _lastH As Integer = -1
    Private _lastDpi100 As Integer = -1
    Private _lastRadius100 As Integer = -1
    Private _lastBase As SKColor = Nothing
    Private _lastSigma100 As Integer = -1
    Private _lastOffY100 As Integer = -1
    Private _lastAlpha As Integer = -1

    ''' <summary>
    ''' Layered cache, using the same scheme but keeping sigma, offset and alpha separately for
    ''' layers A and B.
    ''' </summary>
    Private _layerImg As SKImage = Nothing
    Private _layerPad As Integer = 0
    Private _layerOffsetY As Integer = 0
    Private _layerLastW As Integer = -1
    Private _layerLastH As Integer = -1
    Private _layerLastDpi100 As Integer = -1
    Private _layerLastRadius100 As Integer = -1
    Private _layerLastBase As SKColor = Nothing
    Private _layerLastSigA100 As Integer = -1
    Private _layerLastOffA100 As Integer = -1
    Private _layerLastAlA As Integer = -1
    Private _layerLastSigB100 As Integer = -1
    Private _layerLastOffB100 As Integer = -1
    Private _layerLastAlB As Integer = -1

    ''' <summary>
    ''' Card cache, using the same scheme as the layered cache but held separately, so a layered
    ''' shadow and a card shadow of different sizes can both stay cached.
    ''' </summary>
    Private _cardImg As SKImage = Nothing
    Private _cardPad As Integer = 0
    Private _cardOffsetY As Integer = 0
    Private _cardLastW As Integer = -1
    Private _cardLastH As Integer = -1
    Private _cardLastDpi100 As Integer = -1
    Private _cardLastRadius100 As Integer = -1
    Private _cardLastBase As SKColor = Nothing
    Private _cardLastSigA100 As Integer = -1
    Private _cardLastOffA100 As Integer = -1
    Private _cardLastAlA As Integer = -1
    Private _cardLastSigB100 As Integer = -1
    Private _cardLastOffB100 As Integer = -1
    Private _cardLastAlB As Integer = -1

    ''' <summary>
    ''' Each paint is disposed in its own Try, so a failure in one still releases the others. Errors
    ''' go to the render-fallback silencer instead of propagating.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If
        _disposed = True
        SafeDisposeImage(_img)
        SafeDisposeImage(_layerImg)
        SafeDisposeImage(_cardImg)
        Try
            _buildFill.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try
        Try
            _haloPaint.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try
        Try
            _tmpFill.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the field ByRef so the Finally nulls the caller's field even when Dispose throws. A
    ''' null cache image then makes the next Ensure check rebuild.
    ''' </summary>
    Private Shared Sub SafeDisposeImage(ByRef img As SKImage)
        If img Is Nothing Then
            Return
        End If
        Try
            img.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        Finally
            img = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the card-shadow paint color for a given surface theme.
    ''' </summary>
    Private Shared Function ResolveShadowBase(surfaceTheme As IMASFoundationSurfaceTheme) As SKColor
        ' A null theme returns the core default unchanged; the draw methods still pass it through
        ' CleanShadowColor later.
        Dim sBase As SKColor = Core.ShadowBase
        If surfaceTheme Is Nothing Then
            Return sBase
        End If

        Dim stBase As SKColor = surfaceTheme.ShadowBase
        ' A fully transparent theme shadow counts as unset and falls back to the core default.
        If stBase.Alpha = 0 Then
            stBase = sBase
        End If

        Dim coldTint As SKColor = surfaceTheme.BackgroundColdTint
        ' Without a cold tint, the shadow is only desaturated. With a tint, its hue moves 12% of
        ' the way toward the tint's hue, saturation is capped at 0.1, and lightness moves 4%
        ' toward the tint's lightness.
        If coldTint.Alpha = 0 Then
            Return CleanShadowColor(stBase, 0.12F)
        End If

        Return MixShadowHueHsl(stBase, coldTint, 0.12F, 0.1F, 0.04F)
    End Function

    ''' <summary>
    ''' Forces a colour into a dark, muted shadow tone while keeping its hue. Saturation becomes 42%
    ''' of the input, floored at 0.02 and capped by satMax, and lightness is clamped to 0.06–0.18.
    ''' For example, s 0.5 and l 0.4 with satMax 0.12 give s 0.12 (0.21 capped) and l 0.18. Alpha is
    ''' always 255; callers apply their own alpha.
    ''' </summary>
    Private Shared Function CleanShadowColor(c As SKColor, satMax As Single) As SKColor
        Dim h, s, l As Single
        HslMath.RgbToHsl(c, h, s, l)
        satMax = HslMath.Clamp01(satMax)
        s = Math.Min(Math.Max(0.02F, s * 0.42F), satMax)
        l = Math.Max(0.06F, Math.Min(l, 0.18F))
        Return HslMath.HslToRgb(h, s, l, 255)
    End Function

    Private Shared Function MixShadowHueHsl(shadowBase As SKColor,
                                              coldTint As SKColor,
                                              huePull As Single,
                                              satTarget As Single,
                                              lightPull As Single) As SKColor
        huePull = HslMath.Clamp01(huePull)
        satTarget = HslMath.Clamp01(satTarget)
        lightPull = HslMath.Clamp01(lightPull)

        Dim sHue, sSat, sLight As Single
        HslMath.RgbToHsl(shadowBase, sHue, sSat, sLight)

        Dim tHue, tSat, tLight As Single
        HslMath.RgbToHsl(coldTint, tHue, tSat, tLight)

        ' Using the shortest arc keeps the pull from swinging the long way round. For example, hue
        ' 350 pulled 12% toward 10 lands at 352.4, not near 309.
        Dim dHue As Single = HslMath.HueShortestDelta(sHue, tHue)
        Dim rHue As Single = HslMath.WrapHue(sHue + (dHue * huePull))
        ' Saturation is 38% of the shadow's own, capped at satTarget; the tint's saturation is not
        ' used.
        Dim rSat As Single = Math.Min(satTarget, Math.Max(0F, sSat * 0.38F))
        Dim rLight As Single = sLight + ((tLight - sLight) * lightPull)
        ' Lightness is capped at 0.22, so the tint cannot lift the shadow toward mid grey.
        rLight = Math.Min(HslMath.Clamp01(rLight), 0.22F)
        Return HslMath.HslToRgb(rHue, rSat, rLight, 255)
    End Function

    ''' <summary>
    ''' Derives a shadow colour from the theme's mid surface colour, keeping its hue. Lightness
    ''' becomes 16% of the surface's, clamped to 0.05–0.2, and saturation becomes 28%, clamped to
    ''' 0.03–0.12. For example, l 0.5 and s 0.5 give l 0.08 and s 0.12 (0.14 capped). A null theme
    ''' or a transparent surface falls back to the core default.
    ''' </summary>
    Friend Shared Function ShadowBase_FromSurface(surfaceTheme As IMASFoundationSurfaceTheme) As SKColor
        If surfaceTheme Is Nothing OrElse surfaceTheme.SurfaceMid.Alpha = 0 Then
            Return Core.ShadowBase
        End If
        Dim hue, sat, light As Single
        HslMath.RgbToHsl(surfaceTheme.SurfaceMid, hue, sat, light)
        light = Math.Max(0.05F, Math.Min(0.2F, light * 0.16F))
        sat = Math.Max(0.03F, Math.Min(0.12F, sat * 0.28F))
        Return HslMath.HslToRgb(hue, sat, light, 255)
    End Function

    ''' <summary>
    ''' Renders the single outer shadow into a new padded image. The caller updates the key fields
    ''' afterwards.
    ''' </summary>
    Private Sub RebuildOuter(w As Integer, h As Integer, radiusPx As Single, dpi As Single, shadowBase As SKColor, s As DRAVOLIOShadowSpec)
        SafeDisposeImage(_img)

        Dim sigmaPx As Single = s.SigmaDip * dpi
        Dim offY As Single = s.OffsetYDip * dpi
        Dim alpha As Byte = s.Alpha

        ' Padding covers the blur spread. For example, sigma 4 dip at dpi 1.5 is 6 px; times a
        ' PadSigmaMul of 3.1 that is 18.6, whose ceiling 19 plus 3 gives 22, unless PadMinPx is
        ' larger.
        Dim pad As Integer = Math.Max(s.PadMinPx, CInt(Math.Ceiling(sigmaPx * s.PadSigmaMul)) + 3)
        Dim bw As Integer = w + pad * 2
        ' The extra height below holds a positive vertical offset plus a 3 px margin; a negative
        ' offset adds nothing here.
        Dim bh As Integer = h + pad * 2 + CInt(Math.Ceiling(Math.Max(0F, offY))) + 3

        Using surf = SKSurface.Create(New SKImageInfo(bw, bh))
            With surf.Canvas
                .Clear(Core.Transparent)
                _buildFill.BlendMode = SKBlendMode.SrcOver
                _buildFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, alpha)
                Using blur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaPx)
                    _buildFill.MaskFilter = blur
                    ' The rect is shifted down by offY inside the image, so the offset is baked
                    ' into the bitmap and _offsetY is set to 0. SnapRectHalf aligns the rect
                    ' before the blurred fill.
                    Dim rr = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offY, pad + w, pad + offY + h))
                    .DrawRoundRect(rr, radiusPx, radiusPx, _buildFill)
                    ' Clearing the mask filter before the Using disposes it keeps the shared paint
                    ' from holding a disposed filter.
                    _buildFill.MaskFilter = Nothing
                End Using
                _buildFill.BlendMode = SKBlendMode.SrcOver
            End With
            ' The snapshot is taken while the surface is alive; the Using then releases the
            ' surface.
            _img = surf.Snapshot()
        End Using
        _pad = pad
        _offsetY = 0
    End Sub

    ' Layered shadow cache – avoids rebuilding the bitmap each frame
    ' when none of the key parameters (rect size, radius, dpi, colour,
    ' per-layer sigma/offset/alpha) have changed.
    Private Sub EnsureLayeredCache(r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOLayeredShadowSpec)
        ' Keys use whole pixels (at least 1) and hundredths of the dpi-scaled values. A rect that
        ' only moves, or changes size by a fraction of a pixel, therefore reuses the image. After
        ' a rebuild, all keys are stored together, so the next call compares against what was
        ' actually built.
        Dim wPx As Integer = Math.Max(1, CInt(r.Width))
        Dim hPx As Integer = Math.Max(1, CInt(r.Height))
        Dim dpi100 As Integer = CInt(dpi * 100F)
        Dim rad100 As Integer = CInt(radiusPx * 100F)
        Dim sigA100 As Integer = CInt(spec.SigmaA_Dip * dpi * 100F)
        Dim offA100 As Integer = CInt(spec.OffY_A_Dip * dpi * 100F)
        Dim sigB100 As Integer = CInt(spec.SigmaB_Dip * dpi * 100F)
        Dim offB100 As Integer = CInt(spec.OffY_B_Dip * dpi * 100F)
        If _layerImg Is Nothing OrElse _
           wPx <> _layerLastW OrElse hPx <> _layerLastH OrElse _
           dpi100 <> _layerLastDpi100 OrElse rad100 <> _layerLastRadius100 OrElse _
           shadowBase <> _layerLastBase OrElse _
           sigA100 <> _layerLastSigA100 OrElse offA100 <> _layerLastOffA100 OrElse _
           spec.AlphaA <> _layerLastAlA OrElse _
           sigB100 <> _layerLastSigB100 OrElse offB100 <> _layerLastOffB100 OrElse _
           spec.AlphaB <> _layerLastAlB Then
            RebuildLayered(wPx, hPx, radiusPx, dpi, shadowBase, spec)
            _layerLastW = wPx : _layerLastH = hPx : _layerLastDpi100 = dpi100
            _layerLastRadius100 = rad100 : _layerLastBase = shadowBase
            _layerLastSigA100 = sigA100 : _layerLastOffA100 = offA100 : _layerLastAlA = spec.AlphaA
            _layerLastSigB100 = sigB100 : _layerLastOffB100 = offB100 : _layerLastAlB = spec.AlphaB
        End If
    End Sub

    ''' <summary>
    ''' Renders like RebuildOuter but puts two blurred rects into one image. The padding and extra
    ''' height come from the larger sigma and the larger offset of the two layers.
    ''' </summary>
    Private Sub RebuildLayered(w As Integer, h As Integer, radiusPx As Single, dpi As Single, shadowBase As SKColor, s As DRAVOLIOLayeredShadowSpec)
        SafeDisposeImage(_layerImg)

        ' Derive padding from the largest blur/offset across both layers
        Dim sigmaA As Single = s.SigmaA_Dip * dpi
        Dim offA As Single = s.OffY_A_Dip * dpi
        Dim sigmaB As Single = s.SigmaB_Dip * dpi
        Dim offB As Single = s.OffY_B_Dip * dpi
        Dim maxSigma As Single = Math.Max(sigmaA, sigmaB)
        Dim maxOff As Single = Math.Max(offA, offB)
        Dim pad As Integer = Math.Max(s.PadMinPx, CInt(Math.Ceiling(maxSigma * s.PadSigmaMul)) + 3)
        Dim bw As Integer = w + pad * 2
        Dim bh As Integer = h + pad * 2 + CInt(Math.Ceiling(maxOff)) + 3

        Using surf = SKSurface.Create(New SKImageInfo(bw, bh))
            With surf.Canvas
                .Clear(Core.Transparent)

                ' A layer with zero alpha or a sigma of 0.001 px or less is skipped. Both layers
                ' use SrcOver, so layer B composites on top of layer A.
                If s.AlphaA <> 0 AndAlso sigmaA > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, s.AlphaA)
                    Using blur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaA)
                        _tmpFill.MaskFilter = blur
                        Dim rr = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offA, pad + w, pad + offA + h))
                        .DrawRoundRect(rr, radiusPx, radiusPx, _tmpFill)
                        _tmpFill.MaskFilter = Nothing
                    End Using
                End If

                If s.AlphaB <> 0 AndAlso sigmaB > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, s.AlphaB)
                    Using blur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaB)
                        _tmpFill.MaskFilter = blur
                        Dim rr = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offB, pad + w, pad + offB + h))
                        .DrawRoundRect(rr, radiusPx, radiusPx, _tmpFill)
                        _tmpFill.MaskFilter = Nothing
                    End Using
                End If

                _tmpFill.BlendMode = SKBlendMode.SrcOver
            End With
            _layerImg = surf.Snapshot()
        End Using
        _layerPad = pad
        _layerOffsetY = 0
    End Sub

    ' DRAVOLIOCardShadowSpec cache – same bitmap-cache pattern as the layered cache
    Private Sub EnsureCardCache(r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOCardShadowSpec)
        ' Uses the same key logic as EnsureLayeredCache, compared against the card fields.
        Dim wPx As Integer = Math.Max(1, CInt(r.Width))
        Dim hPx As Integer = Math.Max(1, CInt(r.Height))
        Dim dpi100 As Integer = CInt(dpi * 100F)
        Dim rad100 As Integer = CInt(radiusPx * 100F)
        Dim sigA100 As Integer = CInt(spec.SigmaA_Dip * dpi * 100F)
        Dim offA100 As Integer = CInt(spec.OffY_A_Dip * dpi * 100F)
        Dim sigB100 As Integer = CInt(spec.SigmaB_Dip * dpi * 100F)
        Dim offB100 As Integer = CInt(spec.OffY_B_Dip * dpi * 100F)
        If _cardImg Is Nothing OrElse _
           wPx <> _cardLastW OrElse hPx <> _cardLastH OrElse _
           dpi100 <> _cardLastDpi100 OrElse rad100 <> _cardLastRadius100 OrElse _
           shadowBase <> _cardLastBase OrElse _
           sigA100 <> _cardLastSigA100 OrElse offA100 <> _cardLastOffA100 OrElse _
           spec.AlphaA <> _cardLastAlA OrElse _
           sigB100 <> _cardLastSigB100 OrElse offB100 <> _cardLastOffB100 OrElse _
           spec.AlphaB <> _cardLastAlB Then
            RebuildCard(wPx, hPx, radiusPx, dpi, shadowBase, spec)
            _cardLastW = wPx : _cardLastH = hPx : _cardLastDpi100 = dpi100
            _cardLastRadius100 = rad100 : _cardLastBase = shadowBase
            _cardLastSigA100 = sigA100 : _cardLastOffA100 = offA100 : _cardLastAlA = spec.AlphaA
            _cardLastSigB100 = sigB100 : _cardLastOffB100 = offB100 : _cardLastAlB = spec.AlphaB
        End If
    End Sub

    ''' <summary>
    ''' Mirrors RebuildLayered for the card spec, writing the card image and padding instead.
    ''' </summary>
    Private Sub RebuildCard(w As Integer, h As Integer, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOCardShadowSpec)
        SafeDisposeImage(_cardImg)

        ' Derive padding from the largest blur/offset across both layers
        Dim sigmaA As Single = spec.SigmaA_Dip * dpi
        Dim offA As Single = spec.OffY_A_Dip * dpi
        Dim sigmaB As Single = spec.SigmaB_Dip * dpi
        Dim offB As Single = spec.OffY_B_Dip * dpi
        Dim maxSigma As Single = Math.Max(sigmaA, sigmaB)
        Dim maxOff As Single = Math.Max(offA, offB)
        Dim pad As Integer = Math.Max(spec.PadMinPx, CInt(Math.Ceiling(maxSigma * spec.PadSigmaMul)) + 3)
        Dim bw As Integer = w + pad * 2
        Dim bh As Integer = h + pad * 2 + CInt(Math.Ceiling(maxOff)) + 3

        Using surf = SKSurface.Create(New SKImageInfo(bw, bh))
            With surf.Canvas
                .Clear(Core.Transparent)

                If spec.AlphaA <> 0 AndAlso sigmaA > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, spec.AlphaA)
                    Using blur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaA)
                        _tmpFill.MaskFilter = blur
                        Dim rr = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offA, pad + w, pad + offA + h))
                        .DrawRoundRect(rr, radiusPx, radiusPx, _tmpFill)
                        _tmpFill.MaskFilter = Nothing
                    End Using
                End If

                If spec.AlphaB <> 0 AndAlso sigmaB > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, spec.AlphaB)
                    Using blur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaB)
                        _tmpFill.MaskFilter = blur
                        Dim rr = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offB, pad + w, pad + offB + h))
                        .DrawRoundRect(rr, radiusPx, radiusPx, _tmpFill)
                        _tmpFill.MaskFilter = Nothing
                    End Using
                End If

                _tmpFill.BlendMode = SKBlendMode.SrcOver
            End With
            _cardImg = surf.Snapshot()
        End Using
        _cardPad = pad
        _cardOffsetY = 0
    End Sub

End Class
End Namespace
