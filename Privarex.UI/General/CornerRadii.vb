' Computes corner radii in physical pixels by looking up a radius profile for a surface family, or
' for a control kind in the obsolete overloads. A capsule profile yields half the rectangle's
' shorter side. Any other profile scales its per-layer value by DPI, capped by a layer-specific
' fraction of the height and by half the shorter side. Inset helpers subtract an inset from a
' resolved radius and snap the result to half pixels. Rects 1 px or smaller and invalid numbers
' resolve to 0.
Imports SkiaSharp
Imports Privarex.UI.Values

Namespace General
' Foundational generic rule: DRAVOLIO owns surface radius decisions and feeds
' physical radii into renderer APIs.
Friend NotInheritable Class CornerRadii

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Per-layer caps as a fraction of rect height, read by ResolveAdaptiveMaxPx; all sit below
    ''' 0.5, so on shapes whose height is the shorter side a scaled radius stops short of a full
    ''' pill.
    ''' </summary>
    Private Const AdaptiveSurfaceHeightFactor As Single = 0.45F
    Private Const AdaptiveInteractionHeightFactor As Single = 0.47F
    Private Const AdaptiveShadowHeightFactor As Single = 0.46F

    ''' <summary>
    ''' Marked obsolete with the error flag, so a call from non-obsolete code fails to compile.
    ''' </summary>
    <Obsolete("Use DRAVOLIORadiusResolver through the architecture contract system. Direct CornerRadii kind-based usage is forbidden.", True)>
    Friend Shared Function ResolvePx(kind As CommonEnums.ControlKind,
                                     rPx As SKRect,
                                     dpi As Single) As Single
        Return ResolvePx(kind, RadiusLayer.Surface, rPx, dpi)
    End Function

    <Obsolete("Use DRAVOLIORadiusResolver through the architecture contract system. Direct CornerRadii kind-based usage is forbidden.", True)>
    Friend Shared Function ResolvePx(kind As CommonEnums.ControlKind,
                                     layer As RadiusLayer,
                                     rPx As SKRect,
                                     dpi As Single) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        ' Rects 1 px or smaller on either side resolve to 0 before any profile lookup.
        If Not HasUsableSize(rPx) Then Return 0.0F

        Return ResolveFromProfile(
            SurfaceFamilyRadiusProfiles.RadiusProfileForKind(kind),
            layer,
            rPx,
            dpi
        )
    End Function

    <Obsolete("Use DRAVOLIORadiusResolver.ResolveSurfacePx instead.", True)>
    Friend Shared Function ResolveSurfacePx(kind As CommonEnums.ControlKind,
                                            rPx As SKRect,
                                            dpi As Single) As Single
        Return ResolvePx(kind, RadiusLayer.Surface, rPx, dpi)
    End Function

    <Obsolete("Use DRAVOLIORadiusResolver.ResolveInteractionPx instead.", True)>
    Friend Shared Function ResolveInteractionPx(kind As CommonEnums.ControlKind,
                                                rPx As SKRect,
                                                dpi As Single) As Single
        Return ResolvePx(kind, RadiusLayer.Interaction, rPx, dpi)
    End Function

    <Obsolete("Use DRAVOLIORadiusResolver.ResolveShadowPx instead.", True)>
    Friend Shared Function ResolveShadowPx(kind As CommonEnums.ControlKind,
                                           rPx As SKRect,
                                           dpi As Single) As Single
        Return ResolvePx(kind, RadiusLayer.Shadow, rPx, dpi)
    End Function

    ''' <summary>
    ''' Family-based entry point that still compiles for callers; this overload resolves the Surface
    ''' layer.
    ''' </summary>
    Friend Shared Function ResolveFamilyPx(fam As CommonEnums.SurfaceFamily,
                                           rPx As SKRect,
                                           dpi As Single) As Single
        Return ResolveFamilyPx(fam, RadiusLayer.Surface, rPx, dpi)
    End Function

    Friend Shared Function ResolveFamilyPx(fam As CommonEnums.SurfaceFamily,
                                           layer As RadiusLayer,
                                           rPx As SKRect,
                                           dpi As Single) As Single
        ' SafeDpi raises any DPI below 1 to 1, so a DPI of 0.75 still scales the profile value by
        ' 1.
        dpi = PixelSnap.SafeDpi(dpi)
        If Not HasUsableSize(rPx) Then Return 0.0F

        Return ResolveFromProfile(
            SurfaceFamilyRadiusProfiles.RadiusProfileForFamily(fam),
            layer,
            rPx,
            dpi
        )
    End Function

    Friend Shared Function ResolveInsetRadiusPx(baseRadiusPx As Single,
                                                insetPx As Single) As Single
        ' Example: base 18 with inset 2.3 gives 15.7, snapped to 15.5; an inset at or above the
        ' base gives 0, which is returned without snapping.
        Dim r = PixelSnap.RadiusMinus(baseRadiusPx, insetPx)
        r = PixelSnap.SafeRadius(r)
        If r > 0.0F Then
            r = PixelSnap.SnapHalf(r)
        End If

        Return r
    End Function

    ''' <summary>
    ''' Convenience: derivera innerradie från en ControlKind.
    ''' Använd detta när du eleverar en yta till ControlKind-enheten.
    ''' </summary>
    Friend Shared Function ResolveInsetPx(kind As CommonEnums.ControlKind,
                                          layer As RadiusLayer,
                                          baseRectPx As SKRect,
                                          insetPx As Single,
                                          dpi As Single) As Single
        ' The kind is mapped to its family first, so this goes through the family path rather than
        ' the obsolete kind overloads.
        Return ResolveInsetRadiusPx(
            ResolveFamilyPx(CommonEnums.MapKindToFamily(kind), layer, baseRectPx, dpi),
            insetPx
        )
    End Function

    ''' <summary>
    ''' Variant för direkt <see cref="CommonEnums.SurfaceFamily"/>-mapping (t.ex. wrappers
    ''' som inte enas på ControlKind men har en explicit familyfunktion).
    ''' Håll denna metod så att family-kopplad inset-logik fortsätter att
    ''' använda SurfaceFamily som primär nyckel.
    ''' </summary>
    Friend Shared Function ResolveFamilyInsetPx(fam As CommonEnums.SurfaceFamily,
                                                layer As RadiusLayer,
                                                baseRectPx As SKRect,
                                                insetPx As Single,
                                                dpi As Single) As Single
        Return ResolveInsetRadiusPx(
            ResolveFamilyPx(fam, layer, baseRectPx, dpi),
            insetPx
        )
    End Function

    Private Shared Function ResolveFromProfile(profile As RadiusProfile,
                                               layer As RadiusLayer,
                                               rPx As SKRect,
                                               dpi As Single) As Single
        ' Capsule profiles ignore layer and DPI and take half the shorter side.
        If profile.IsCapsule Then
            Return ResolveCapsuleRadiusPx(rPx)
        End If

        Return ResolveScaledRadiusPx(ResolveScale(profile, layer), layer, rPx, dpi)
    End Function

    ''' <summary>
    ''' Any layer other than Interaction or Shadow uses the Surface scale.
    ''' </summary>
    Private Shared Function ResolveScale(profile As RadiusProfile,
                                         layer As RadiusLayer) As RadiusScale
        Select Case layer
            Case RadiusLayer.Interaction
                Return profile.Interaction
            Case RadiusLayer.Shadow
                Return profile.Shadow
            Case Else
                Return profile.Surface
        End Select
    End Function

    Private Shared Function ResolveScaledRadiusPx(scale As RadiusScale,
                                                 layer As RadiusLayer,
                                                 rPx As SKRect,
                                                 dpi As Single) As Single
        ' Example: a profile value of 12 DIP at DPI 2 gives 24; on a 200x40 rect the Surface cap
        ' is min(40 × 0.45, 20) = 18, so 18 is returned.
        Dim r = SurfaceFamilyRadiusProfiles.RadiusDip(scale) * dpi
        Dim maxR = ResolveMaxRadiusPx(layer, rPx)
        If r > maxR Then r = maxR
        ' This check runs after capping because a NaN radius fails the r > maxR test and would
        ' otherwise pass through unchanged.
        If r < 0.0F OrElse Single.IsNaN(r) OrElse Single.IsInfinity(r) Then r = 0.0F

        Return PixelSnap.SafeRadius(r)
    End Function

    Friend Shared Function ResolveCapsuleRadiusPx(rPx As SKRect) As Single
        ' This path has no minimum-size check; an inverted rect with negative width or height
        ' clamps to 0.
        Dim r = Math.Min(rPx.Width, rPx.Height) * 0.5F
        Return PixelSnap.SafeRadius(Math.Max(0.0F, r))
    End Function

    Private Shared Function ResolveMaxRadiusPx(layer As RadiusLayer,
                                               rPx As SKRect) As Single
        ' Half the shorter side is the hard limit, because a larger radius cannot fit both corners
        ' along that side.
        Dim capsuleMaxR = Math.Max(0.0F, Math.Min(rPx.Width, rPx.Height) * 0.5F)
        Dim layerMaxR = ResolveAdaptiveMaxPx(layer, rPx)

        ' The layer cap applies only when it is positive and smaller; on a tall 30x100 rect the
        ' Surface cap of 45 exceeds the capsule limit of 15, so 15 is used.
        If layerMaxR > 0.0F AndAlso layerMaxR < capsuleMaxR Then
            Return layerMaxR
        End If

        Return capsuleMaxR

    End Function

    Private Shared Function ResolveAdaptiveMaxPx(layer As RadiusLayer,
                                                 rPx As SKRect) As Single
        Dim factor As Single
        Select Case layer
            Case RadiusLayer.Interaction
                factor = AdaptiveInteractionHeightFactor
            Case RadiusLayer.Shadow
                factor = AdaptiveShadowHeightFactor
            Case Else
                factor = AdaptiveSurfaceHeightFactor
        End Select

        ' The cap depends on height alone, never on width, for every layer.
        Dim maxR = rPx.Height * factor
        If Single.IsNaN(maxR) OrElse Single.IsInfinity(maxR) Then Return 0.0F

        Return Math.Max(0.0F, maxR)
    End Function

    ''' <summary>
    ''' Both sides must exceed 1; because Width and Height are Right minus Left and Bottom minus
    ''' Top, an inverted rect fails too.
    ''' </summary>
    Private Shared Function HasUsableSize(rPx As SKRect) As Boolean
        Return rPx.Width > 1.0F AndAlso rPx.Height > 1.0F
    End Function

End Class
End Namespace
