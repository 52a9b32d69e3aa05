' Provides the drawing entry points of the shadow painter. Each shadow kind (single outer,
' two-layer, card) has three levels. A contract-and-theme entry resolves a colour and a spec. A
' contract-and-colour entry resolves the base rect and corner radius. A pixel-level method cleans
' the colour, refreshes the cached bitmap and blits it. Matching Compute*PadPx functions use the
' rebuild padding formula to report how far each shadow reaches outside its rect, so callers can
' reserve room. An inner halo draws a blurred stroke directly, and shared helpers draw uncached
' blurred or flat shapes with a throwaway paint.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.Color

Namespace Rendering
Partial Friend NotInheritable Class DRAVOLIOShadowPainter

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Validates the contract, turns the theme into a base colour and the contract into an outer
    ''' spec, then defers to the overload below.
    ''' </summary>
    Friend Sub DrawShadow(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, surfaceTheme As IMASFoundationSurfaceTheme)
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
        Dim spec = DRAVOLIOShadowResolver.ResolveOuter(contract)
        DrawShadow(canvas, r, contract, dpi, shadowBase, spec)
    End Sub

    ''' <summary>
    ''' A disposed painter or a null canvas makes this a silent no-op, but a null contract still
    ''' throws. Rects of 1 px or less in either dimension draw nothing.
    ''' </summary>
    Friend Sub DrawShadow(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOShadowSpec)
        If _disposed OrElse canvas Is Nothing Then
            Return
        End If
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If r.Width <= 1F OrElse r.Height <= 1F Then
            Return
        End If
        contract.AssertConsumable()
        dpi = PixelSnap.SafeDpi(dpi)
        Dim outer As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
        Dim baseRect As SKRect
        ' The geometry helper may reject the rect, in which case nothing is drawn. Otherwise, the
        ' radius is resolved against the adjusted rect rather than the one passed in.
        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, outer, baseRect) Then
            Return
        End If
        Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
        DrawShadow(canvas, baseRect, radiusPx, dpi, shadowBase, spec)
    End Sub

    Friend Sub DrawLayeredShadow(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, surfaceTheme As IMASFoundationSurfaceTheme)
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        Dim shadowBase = ResolveShadowBase(surfaceTheme)
        Dim spec = DRAVOLIOShadowResolver.ResolveLayered(contract)
        DrawLayeredShadow(canvas, r, contract, dpi, shadowBase, spec)
    End Sub

    Friend Sub DrawLayeredShadow(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOLayeredShadowSpec)
        If _disposed OrElse canvas Is Nothing Then
            Return
        End If
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If r.Width <= 1F OrElse r.Height <= 1F Then
            Return
        End If
        contract.AssertConsumable()
        dpi = PixelSnap.SafeDpi(dpi)
        Dim outer As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
        Dim baseRect As SKRect
        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, outer, baseRect) Then
            Return
        End If
        Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
        DrawLayeredShadow(canvas, baseRect, radiusPx, dpi, shadowBase, spec)
    End Sub

    ''' <summary>
    ''' The secondary flag selects the alternate card spec from the resolver; otherwise this works
    ''' like the DrawShadow entry.
    ''' </summary>
    Friend Sub DrawCardShadow(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, surfaceTheme As IMASFoundationSurfaceTheme, Optional secondary As Boolean = False)
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
        Dim spec = DRAVOLIOShadowResolver.ResolveCard(contract, secondary)
        DrawCardShadow(canvas, r, contract, dpi, shadowBase, spec)
    End Sub

    Friend Sub DrawCardShadow(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOCardShadowSpec)
        If _disposed OrElse canvas Is Nothing Then
            Return
        End If
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If r.Width <= 1F OrElse r.Height <= 1F Then
            Return
        End If
        contract.AssertConsumable()
        dpi = PixelSnap.SafeDpi(dpi)
        Dim outer As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
        Dim baseRect As SKRect
        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, outer, baseRect) Then
            Return
        End If
        Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
        DrawCardShadow(canvas, baseRect, radiusPx, dpi, shadowBase, spec)
    End Sub

    ''' <summary>
    ''' Expects r and radiusPx already in device pixels. A zero alpha, or a sigma of 0.001 dip or
    ''' less, returns before the cache is touched, so the cached image stays for a later call.
    ''' </summary>
    Friend Sub DrawShadow(canvas As SKCanvas, r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOShadowSpec)
        If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1F OrElse r.Height <= 1F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)
        radiusPx = PixelSnap.SafeRadius(radiusPx)
        If spec.Alpha = 0 OrElse spec.SigmaDip <= 0.001F Then
            Return
        End If

        Dim wPx As Integer = Math.Max(1, CInt(r.Width))
        Dim hPx As Integer = Math.Max(1, CInt(r.Height))
        Dim dpi100 As Integer = CInt(dpi * 100F)
        Dim rad100 As Integer = CInt(radiusPx * 100F)
        Dim sigma100 As Integer = CInt(spec.SigmaDip * dpi * 100F)
        Dim offY100 As Integer = CInt(spec.OffsetYDip * dpi * 100F)
        Dim alphaV As Integer = CInt(spec.Alpha)

        ' The cleaned colour, not the input, is the cache key, so two inputs that clean to the
        ' same colour share one bitmap.
        Dim effBase As SKColor = CleanShadowColor(shadowBase, 0.14F)

        ' A missing image, or any key that differs from the last build, triggers a rebuild; the
        ' key fields are then updated to match.
        If _img Is Nothing OrElse wPx <> _lastW OrElse hPx <> _lastH OrElse _
           dpi100 <> _lastDpi100 OrElse rad100 <> _lastRadius100 OrElse _
           effBase <> _lastBase OrElse sigma100 <> _lastSigma100 OrElse _
           offY100 <> _lastOffY100 OrElse alphaV <> _lastAlpha Then
            RebuildOuter(wPx, hPx, radiusPx, dpi, effBase, spec)
            _lastW = wPx : _lastH = hPx : _lastDpi100 = dpi100
            _lastRadius100 = rad100 : _lastBase = effBase
            _lastSigma100 = sigma100 : _lastOffY100 = offY100 : _lastAlpha = alphaV
        End If

        If _img IsNot Nothing Then
            ' The image was rendered with the rect at (pad, pad), so subtracting the padding lines
            ' the shadow up with r.
            canvas.DrawImage(_img, r.Left - _pad, r.Top - _pad + _offsetY)
        End If
    End Sub

    ''' <summary>
    ''' Returns how far the outer shadow reaches beyond its rect: the rebuild padding plus the
    ''' positive offset rounded up, plus 1 px. For example, sigma 6 px, PadSigmaMul 3.1, PadMinPx 10
    ''' and offset 2 px give 22 + 3 = 25. Returns 0 in exactly the cases where the draw is skipped.
    ''' </summary>
    Friend Shared Function ComputeOuterShadowPadPx(dpi As Single, spec As DRAVOLIOShadowSpec) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        If spec.SigmaDip <= 0.001F OrElse spec.Alpha = 0 Then
            Return 0F
        End If

        Dim sigmaPx As Single = spec.SigmaDip * dpi
        Dim offY As Single = spec.OffsetYDip * dpi
        Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(sigmaPx * spec.PadSigmaMul)) + 3F) + _
               (CSng(Math.Ceiling(CDbl(Math.Max(0F, offY)))) + 1F)
    End Function

    Friend Shared Function ComputeOuterShadowPadPx(contract As DRAVOLIOResolvedComponentContract, dpi As Single) As Single
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        Dim spec = DRAVOLIOShadowResolver.ResolveOuter(contract)
        Return ComputeOuterShadowPadPx(dpi, spec)
    End Function

    ''' <summary>
    ''' Draws a soft ring just inside r: a stroked rounded rect inset by insetPx and blurred by
    ''' sigmaDip. For example, at dpi 1 with the defaults, the stroke is 1 px (0.95 floored to 1),
    ''' the inset is 1.15 px and the blur sigma is 3 px. The colour is the cleaned shadow base with
    ''' the given alpha, and nothing is cached.
    ''' </summary>
    Friend Sub DrawInnerHalo(canvas As SKCanvas, r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, Optional alpha As Byte = 12, Optional sigmaDip As Single = 3.0F, Optional strokeDip As Single = 0.95F, Optional insetDip As Single = 1.15F)
        If _disposed OrElse canvas Is Nothing OrElse r.Width <= 2F OrElse r.Height <= 2F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)
        radiusPx = PixelSnap.SafeRadius(radiusPx)
        Dim effH As SKColor = CleanShadowColor(shadowBase, 0.12F)
        Dim strokePx As Single = Math.Max(1.0F, strokeDip * dpi)
        Dim insetPx As Single = Math.Max(0.5F, insetDip * dpi)
        Dim rr As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(r, insetPx))
        ' Insetting can make a small rect degenerate, so its size is checked again afterwards.
        If rr.Width <= 2F OrElse rr.Height <= 2F Then
            Return
        End If

        ' Halo radius is reduced by the inset so the stroke tracks the inset rectangle.
        Dim haloRadius As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)

        _haloPaint.StrokeWidth = strokePx
        _haloPaint.BlendMode = SKBlendMode.SrcOver
        _haloPaint.Color = New SKColor(effH.Red, effH.Green, effH.Blue, alpha)
        Using haloBlur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaDip * dpi)
            _haloPaint.MaskFilter = haloBlur
            ' The Finally clears the blur from the shared paint even if the draw throws.
            Try
                canvas.DrawRoundRect(rr, haloRadius, haloRadius, _haloPaint)
            Finally
                _haloPaint.MaskFilter = Nothing
            End Try
        End Using
        _haloPaint.BlendMode = SKBlendMode.SrcOver
    End Sub

    ''' <summary>
    ''' Resolves the base rect, radius and theme colour the same way as the shadow entry points,
    ''' then draws with the pixel overload.
    ''' </summary>
    Friend Sub DrawInnerHalo(canvas As SKCanvas, r As SKRect, contract As DRAVOLIOResolvedComponentContract, dpi As Single, surfaceTheme As IMASFoundationSurfaceTheme, Optional alpha As Byte = 12, Optional sigmaDip As Single = 3.0F, Optional strokeDip As Single = 0.95F, Optional insetDip As Single = 1.15F)
        If _disposed OrElse canvas Is Nothing Then
            Return
        End If
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        If r.Width <= 2F OrElse r.Height <= 2F Then
            Return
        End If
        contract.AssertConsumable()
        dpi = PixelSnap.SafeDpi(dpi)
        Dim outer As DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
        Dim baseRect As SKRect
        If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, outer, baseRect) Then
            Return
        End If
        Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
        Dim sBase As SKColor = ResolveShadowBase(surfaceTheme)
        DrawInnerHalo(canvas, baseRect, radiusPx, dpi, sBase, alpha, sigmaDip, strokeDip, insetDip)
    End Sub

    ''' <summary>
    ''' Builds a two-layer spec from the theme's idle values. Layer A uses them directly. Layer B is
    ''' tighter and lighter: sigma is 42% with a 1 dip floor, offset is 38% floored at 0, and alpha
    ''' is 78%. For example, sigma 10, offset 5 and alpha 40 give layer B sigma 4.2, offset 1.9 and
    ''' alpha 31. A null theme yields an all-zero spec, which the draw and pad functions treat as
    ''' nothing to draw.
    ''' </summary>
    Friend Shared Function LayeredSpec_FromThemeIdle(t As IMASLayeredShadowTheme, Optional padMinPx As Integer = 10, Optional padSigmaMul As Single = 3.1F) As DRAVOLIOLayeredShadowSpec
        If t Is Nothing Then
            Return New DRAVOLIOLayeredShadowSpec With {.SigmaA_Dip = 0, .AlphaA = 0, .OffY_A_Dip = 0, .SigmaB_Dip = 0, .AlphaB = 0, .OffY_B_Dip = 0, .PadMinPx = padMinPx, .PadSigmaMul = padSigmaMul}
        End If
        Dim sIdle As Single = t.SigmaDipIdle
        Dim oyIdle As Single = t.OffsetDipIdle
        Dim aIdle As Byte = t.AlphaIdle
        Dim saB As Single = Math.Max(1.0F, sIdle * 0.42F)
        Dim oyB As Single = Math.Max(0.0F, oyIdle * 0.38F)
        Dim aBi As Integer = CInt(aIdle * 0.78F)
        If aBi > 255 Then aBi = 255
        Return New DRAVOLIOLayeredShadowSpec With {.SigmaA_Dip = sIdle, .AlphaA = aIdle, .OffY_A_Dip = oyIdle, .SigmaB_Dip = saB, .AlphaB = CByte(aBi), .OffY_B_Dip = oyB, .PadMinPx = padMinPx, .PadSigmaMul = padSigmaMul}
    End Function

    ''' <summary>
    ''' Returns only when both layers are transparent or both have negligible sigma. One usable
    ''' layer is enough to build the cache, and the rebuild skips the unusable one.
    ''' </summary>
    Friend Sub DrawLayeredShadow(canvas As SKCanvas, r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOLayeredShadowSpec)
        If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1F OrElse r.Height <= 1F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)
        radiusPx = PixelSnap.SafeRadius(radiusPx)
        If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then
            Return
        End If
        If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then
            Return
        End If

        ' Caps shadow saturation at 0.13 here, versus 0.14 for outer shadows and 0.12 for card
        ' shadows.
        shadowBase = CleanShadowColor(shadowBase, 0.13F)
        EnsureLayeredCache(r, radiusPx, dpi, shadowBase, spec)
        If _layerImg IsNot Nothing Then
            canvas.DrawImage(_layerImg, r.Left - _layerPad, r.Top - _layerPad + _layerOffsetY)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same reach formula as the outer shadow, with the larger sigma and the larger offset
    ''' of the two layers. Both layers count toward these maxima, matching the padding the rebuild
    ''' uses.
    ''' </summary>
    Friend Shared Function ComputeLayeredShadowPadPx(dpi As Single, spec As DRAVOLIOLayeredShadowSpec) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then
            Return 0F
        End If
        If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then
            Return 0F
        End If

        Dim sa As Single = spec.SigmaA_Dip * dpi
        Dim sb As Single = spec.SigmaB_Dip * dpi
        Dim oyA As Single = spec.OffY_A_Dip * dpi
        Dim oyB As Single = spec.OffY_B_Dip * dpi
        Dim maxS As Single = Math.Max(sa, sb)
        Dim maxOff As Single = Math.Max(oyA, oyB)

        Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(maxS * spec.PadSigmaMul)) + 3F) + _
               (CSng(Math.Ceiling(CDbl(Math.Max(0F, maxOff)))) + 1F)
    End Function

    Friend Shared Function ComputeLayeredShadowPadPx(contract As DRAVOLIOResolvedComponentContract, dpi As Single) As Single
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        Dim spec = DRAVOLIOShadowResolver.ResolveLayered(contract)
        Return ComputeLayeredShadowPadPx(dpi, spec)
    End Function

    ''' <summary>
    ''' Works like the pixel-level layered method but keeps its own cache, so a layered shadow and a
    ''' card shadow can both stay valid at once.
    ''' </summary>
    Friend Sub DrawCardShadow(canvas As SKCanvas, r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As DRAVOLIOCardShadowSpec)
        If _disposed OrElse canvas Is Nothing OrElse r.Width <= 1F OrElse r.Height <= 1F Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)
        radiusPx = PixelSnap.SafeRadius(radiusPx)
        If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then
            Return
        End If
        If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then
            Return
        End If

        shadowBase = CleanShadowColor(shadowBase, 0.12F)
        EnsureCardCache(r, radiusPx, dpi, shadowBase, spec)
        If _cardImg IsNot Nothing Then
            canvas.DrawImage(_cardImg, r.Left - _cardPad, r.Top - _cardPad + _cardOffsetY)
        End If
    End Sub

    ''' <summary>
    ''' Computes the reach exactly as ComputeLayeredShadowPadPx does, but for the card spec.
    ''' </summary>
    Friend Shared Function ComputeCardShadowPadPx(dpi As Single, spec As DRAVOLIOCardShadowSpec) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then
            Return 0F
        End If
        If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then
            Return 0F
        End If

        Dim sa As Single = spec.SigmaA_Dip * dpi
        Dim sb As Single = spec.SigmaB_Dip * dpi
        Dim oyA As Single = spec.OffY_A_Dip * dpi
        Dim oyB As Single = spec.OffY_B_Dip * dpi
        Dim maxS As Single = Math.Max(sa, sb)
        Dim maxOff As Single = Math.Max(oyA, oyB)

        Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(maxS * spec.PadSigmaMul)) + 3F) + _
               (CSng(Math.Ceiling(CDbl(Math.Max(0F, maxOff)))) + 1F)
    End Function

    Friend Shared Function ComputeCardShadowPadPx(contract As DRAVOLIOResolvedComponentContract, dpi As Single, Optional secondary As Boolean = False) As Single
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        Dim spec = DRAVOLIOShadowResolver.ResolveCard(contract, secondary)
        Return ComputeCardShadowPadPx(dpi, spec)
    End Function

    ''' <summary>
    ''' Draws an uncached blur with a fresh paint on each call, using an image filter rather than a
    ''' mask filter. The colour is used as given, without cleaning, and sigma is floored at 0.01 px.
    ''' Being Shared, it does not depend on a painter instance or its disposal state.
    ''' </summary>
    Friend Shared Sub DrawImmediateBlurredRoundRectShadow(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, sigmaPx As Single, color As SKColor)
        If canvas Is Nothing OrElse rectPx.Width <= 1F OrElse rectPx.Height <= 1F OrElse color.Alpha = 0 Then
            Return
        End If
        radiusPx = PixelSnap.SafeRadius(radiusPx)
        sigmaPx = Math.Max(0.01F, sigmaPx)
        Using filter = SKImageFilter.CreateBlur(sigmaPx, sigmaPx)
            Using p As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = color, .ImageFilter = filter}
                canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, p)
            End Using
        End Using
    End Sub

    Friend Shared Sub DrawFlatRoundRectShadow(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, color As SKColor)
        If canvas Is Nothing OrElse rectPx.Width <= 1F OrElse rectPx.Height <= 1F OrElse color.Alpha = 0 Then
            Return
        End If
        radiusPx = PixelSnap.SafeRadius(radiusPx)
        Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color}
            canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, p)
        End Using
    End Sub

    ''' <summary>
    ''' Unlike the other flat helpers, this accepts any positive size and draws without
    ''' antialiasing, so edges stay hard on pixel boundaries.
    ''' </summary>
    Friend Shared Sub DrawFlatRectShadow(canvas As SKCanvas, rectPx As SKRect, color As SKColor)
        If canvas Is Nothing OrElse rectPx.Width <= 0F OrElse rectPx.Height <= 0F OrElse color.Alpha = 0 Then
            Return
        End If
        Using p As New SKPaint With {.IsAntialias = False, .Style = SKPaintStyle.Fill, .Color = color}
            canvas.DrawRect(rectPx, p)
        End Using
    End Sub

    Friend Shared Sub DrawFlatOvalShadow(canvas As SKCanvas, rectPx As SKRect, color As SKColor)
        If canvas Is Nothing OrElse rectPx.Width <= 1F OrElse rectPx.Height <= 1F OrElse color.Alpha = 0 Then
            Return
        End If
        Using p As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color}
            canvas.DrawOval(rectPx, p)
        End Using
    End Sub

End Class
End Namespace
