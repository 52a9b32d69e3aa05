' Builds the media theme recipe from four shaded regions (track, activeTrack, volume groove and
' volume handle), a control theme and a text theme. Each region is assembled the same way: three
' gradient stops, then an outer line, an inner lift, a wash, a shadow and the brand primary.
' Derived colors pass through one of three clamp helpers, all wrapping
' ThemeColorStyling.ConstrainPerceptual. LimitSurface takes bounds chosen at each call, while
' LimitLine and LimitLift use fixed bounds. Fixed alphas then set how strongly each overlay shows.
Option Strict On
Option Explicit On

Imports Privarex.UI.Values

Namespace Theming

Friend NotInheritable Class DRAVOLIOSignatureMediaThemeRecipeFactory

    Private Sub New()
    End Sub

    Friend Shared Function Create(foundation As IMASThemeFoundation) As MediaThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand = foundation.Brand
        Dim surface = foundation.Surface
        Dim text = foundation.TextColors
        Dim neutrals = foundation.Neutrals

        ' All four palettes are checked before any member is read. The brand colors are then held
        ' in locals and reused across every region.
        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        If text Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")

        Dim primary = brand.BrandPrimary
        Dim primarySoft = brand.BrandPrimarySoft
        Dim primaryStrong = brand.BrandPrimaryStrong
        Dim silver = brand.BrandSilver
        Dim silverSoft = brand.BrandSilverSoft
        Dim highlight = brand.BrandHighlight

        ' Each stop mixes a surface stop with a brand or neutral tint, shifts the result toward a
        ' second tint in LCH, then clamps it. The bands step down per stop; for the transport
        ' track, lightness runs 0.91–0.98 at the top, 0.86–0.95 in the middle and 0.82–0.92 at the
        ' bottom.
        Dim trackTransportTop = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceTop, silverSoft, 0.18F), surface.BackgroundColdTint, 0.08F), 0.91F, 0.98F, 0.008F, 0.028F)
        Dim trackTransportMid = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, silver, 0.14F), surface.MaterialWash, 0.08F), 0.86F, 0.95F, 0.01F, 0.03F)
        Dim trackTransportBot = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, primarySoft, 0.055F), neutrals.MetallicSoft, 0.06F), 0.82F, 0.92F, 0.01F, 0.032F)

        ' The active track's top leans 0.12 toward the highlight color. Its bands sit slightly
        ' higher than the plain track's, for example 0.93–0.985 vs 0.91–0.98 at the top.
        Dim trackPrimaryTop = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceTop, highlight, 0.12F), silverSoft, 0.08F), 0.93F, 0.985F, 0.008F, 0.026F)
        Dim trackPrimaryMid = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, silverSoft, 0.22F), surface.MaterialWash, 0.06F), 0.89F, 0.955F, 0.01F, 0.028F)
        Dim trackPrimaryBot = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, primarySoft, 0.055F), silver, 0.06F), 0.85F, 0.93F, 0.01F, 0.03F)

        ' The groove's top is pulled 0.32 toward BackgroundColdTint, and its bands sit below the
        ' track's, for example 0.78–0.89 at the bottom.
        Dim volumeGrooveTop = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceTop, surface.BackgroundColdTint, 0.32F), silverSoft, 0.06F), 0.88F, 0.955F, 0.012F, 0.034F)
        Dim volumeGrooveMid = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, silverSoft, 0.14F), surface.BackgroundColdTint, 0.12F), 0.83F, 0.925F, 0.012F, 0.036F)
        Dim volumeGrooveBot = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, neutrals.MetallicSoft, 0.18F), primarySoft, 0.04F), 0.78F, 0.89F, 0.012F, 0.036F)

        ' The handle stops start one level lower than the other regions: its top derives from
        ' SurfaceMid, its middle and bottom from SurfaceBot. Its bottom is clamped to 0.76–0.86.
        Dim buttonTop = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, silverSoft, 0.18F), surface.BackgroundColdTint, 0.08F), 0.86F, 0.94F, 0.012F, 0.034F)
        Dim buttonMid = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, silver, 0.16F), surface.MaterialWash, 0.06F), 0.82F, 0.91F, 0.012F, 0.034F)
        Dim buttonBot = LimitSurface(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, neutrals.MetallicEdge, 0.1F), primarySoft, 0.035F), 0.76F, 0.86F, 0.012F, 0.036F)

        ' Argument order: three stops, the outer line (LimitLine, alpha 112), the inner lift and
        ' wash (LimitLift, alphas 64 and 44), ShadowBase at alpha 46, then the unchanged brand
        ' primary.
        Dim track = New DRAVOLIOMediaRegionTheme(
            trackTransportTop,
            trackTransportMid,
            trackTransportBot,
            ColorMath.WithAlpha(LimitLine(ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.18F)), 112),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.BorderInner, highlight, 0.1F)), 64),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.MaterialWash, highlight, 0.1F)), 44),
            ColorMath.WithAlpha(surface.ShadowBase, 46),
            primary
        )

        ' Same layout as track. The outer line mixes toward primary instead of MetallicEdge and is
        ' fainter (alpha 72 vs 112), while the wash is stronger (58 vs 44).
        Dim activeTrack = New DRAVOLIOMediaRegionTheme(
            trackPrimaryTop,
            trackPrimaryMid,
            trackPrimaryBot,
            ColorMath.WithAlpha(LimitLine(ColorMath.Mix(surface.BorderOuter, primary, 0.08F)), 72),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.BorderInner, highlight, 0.08F)), 64),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.MaterialWash, highlight, 0.14F)), 58),
            ColorMath.WithAlpha(surface.ShadowBase, 34),
            primary
        )

        ' The groove's lift and wash mix toward SurfaceTop instead of the highlight. All four of
        ' its overlay alphas (58, 38, 34, 32) are the lowest of any region.
        Dim volumeGrooveRegion = New DRAVOLIOMediaRegionTheme(
            volumeGrooveTop,
            volumeGrooveMid,
            volumeGrooveBot,
            ColorMath.WithAlpha(LimitLine(ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.14F)), 58),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.BorderInner, surface.SurfaceTop, 0.08F)), 38),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.MaterialWash, surface.SurfaceTop, 0.16F)), 34),
            ColorMath.WithAlpha(surface.ShadowBase, 32),
            primary
        )

        Dim volumeHandle = New DRAVOLIOMediaRegionTheme(
            buttonTop,
            buttonMid,
            buttonBot,
            ColorMath.WithAlpha(LimitLine(ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F)), 88),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.BorderInner, surface.SurfaceTop, 0.08F)), 48),
            ColorMath.WithAlpha(LimitLift(ColorMath.Mix(surface.MaterialWash, silverSoft, 0.12F)), 38),
            ColorMath.WithAlpha(surface.ShadowBase, 42),
            primary
        )

        ' The control wash is clamped like a surface stop and shown at alpha 72. The second
        ' control color mixes SurfaceTop 0.16 toward primary without any clamp.
        Dim wash = LimitSurface(ColorMath.Mix(surface.SurfaceMid, primarySoft, 0.055F), 0.86F, 0.955F, 0.01F, 0.032F)
        Dim controls = New DRAVOLIOMediaControlTheme(
            ColorMath.WithAlpha(wash, 72),
            ColorMath.WithAlpha(ColorMath.Mix(surface.SurfaceTop, primary, 0.16F), 132),
            ColorMath.WithAlpha(LimitLine(ColorMath.Mix(surface.BorderOuter, primary, 0.12F)), 82),
            ColorMath.Mix(text.PrimaryText, primaryStrong, 0.14F),
            ColorMath.Mix(text.MutedText, silver, 0.12F)
        )
        ' Text colors are not clamped. The secondary shade is PrimaryText mixed 0.18 toward
        ' silver.
        Dim textTheme = New DRAVOLIOMediaTextTheme(
            text.PrimaryText,
            ColorMath.Mix(text.PrimaryText, silver, 0.18F),
            text.MutedText,
            text.DisabledText
        )

        Return New MediaThemeRecipe(
            track,
            activeTrack,
            volumeGrooveRegion,
            volumeHandle,
            controls,
            textTheme
        )
    End Function

    ''' <summary>
    ''' Thin wrapper that makes each call site pass all four bounds. Its parameter names mark them
    ''' as a lightness range followed by a chroma range.
    ''' </summary>
    Private Shared Function LimitSurface(c As SkiaSharp.SKColor, minLightness As Single, maxLightness As Single, minChroma As Single, maxChroma As Single) As SkiaSharp.SKColor
        Return ThemeColorStyling.ConstrainPerceptual(c, minLightness, maxLightness, minChroma, maxChroma)
    End Function

    ''' <summary>
    ''' Fixed band for every region's outer line and the control border: lightness 0.62–0.82, chroma
    ''' 0.012–0.036.
    ''' </summary>
    Private Shared Function LimitLine(c As SkiaSharp.SKColor) As SkiaSharp.SKColor
        Return ThemeColorStyling.ConstrainPerceptual(c, 0.62F, 0.82F, 0.012F, 0.036F)
    End Function

    ''' <summary>
    ''' Fixed high-lightness, low-chroma band (lightness 0.9–0.985, chroma 0.006–0.026), used for
    ''' every inner lift and wash overlay in the four regions.
    ''' </summary>
    Private Shared Function LimitLift(c As SkiaSharp.SKColor) As SkiaSharp.SKColor
        Return ThemeColorStyling.ConstrainPerceptual(c, 0.9F, 0.985F, 0.006F, 0.026F)
    End Function

End Class

End Namespace
