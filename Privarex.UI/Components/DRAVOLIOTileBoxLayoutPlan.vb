' Converts a responsive layout profile into the pixel metrics used to lay out tile boxes: tile
' size, safe inset, a horizontal gap range, vertical gap and a minimum work size. The overload
' taking a theme context and bounds resolves a profile with the shared Thresholds and then
' forwards to the profile overload. That overload clamps the profile's content, gap and chrome
' scales, tightens them further in Collapsed mode, and multiplies fixed base values by DpiScale.
' The private constructor then clamps once more, so every plan keeps a positive tile size,
' non-negative inset and gaps, and a maximum gap no smaller than the minimum.
Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
    Friend NotInheritable Class DRAVOLIOTileBoxLayoutPlan

        Private ReadOnly _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private ReadOnly _Dpi As Single
        Private ReadOnly _MetricScale As Single
        Private ReadOnly _TileSizePx As Single
        Private ReadOnly _SafeInsetPx As Single
        Private ReadOnly _MinGapXPx As Single
        Private ReadOnly _MaxGapXPx As Single
        Private ReadOnly _GapYPx As Single
        Private ReadOnly _MinWorkSizePx As Single
        Private ReadOnly _IsCollapsed As Boolean

        ''' <summary>
        ''' Shared breakpoints passed to the resolver on both the theme path and the null-profile
        ''' fallback, so both classify sizes against the same values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(
            360.0F,
            260.0F,
            270.0F,
            190.0F,
            180.0F,
            112.0F,
            96.0F,
            56.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend ReadOnly Property MetricScale As Single
            Get
                Return _MetricScale
            End Get
        End Property

        Friend ReadOnly Property TileSizePx As Single
            Get
                Return _TileSizePx
            End Get
        End Property

        Friend ReadOnly Property SafeInsetPx As Single
            Get
                Return _SafeInsetPx
            End Get
        End Property

        Friend ReadOnly Property MinGapXPx As Single
            Get
                Return _MinGapXPx
            End Get
        End Property

        Friend ReadOnly Property MaxGapXPx As Single
            Get
                Return _MaxGapXPx
            End Get
        End Property

        Friend ReadOnly Property GapYPx As Single
            Get
                Return _GapYPx
            End Get
        End Property

        Friend ReadOnly Property MinWorkSizePx As Single
            Get
                Return _MinWorkSizePx
            End Get
        End Property

        Friend ReadOnly Property IsCollapsed As Boolean
            Get
                Return _IsCollapsed
            End Get
        End Property

        Private Sub New(
            ByVal profile As DRAVOLIOResponsiveLayoutProfile,
            ByVal metricScale As Single,
            ByVal tileSizePx As Single,
            ByVal safeInsetPx As Single,
            ByVal minGapXPx As Single,
            ByVal maxGapXPx As Single,
            ByVal gapYPx As Single,
            ByVal minWorkSizePx As Single)

            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))

            _ResponsiveProfile = resolvedProfile
            _Dpi = resolvedProfile.DpiScale
            ' Held to the same 0.62 to 1.28 range that Create applies to the content scale.
            _MetricScale = Math.Max(0.62F, Math.Min(1.28F, metricScale))
            _TileSizePx = Math.Max(1.0F, tileSizePx)
            _SafeInsetPx = Math.Max(0.0F, safeInsetPx)
            _MinGapXPx = Math.Max(0.0F, minGapXPx)
            ' Keeps the horizontal gap range ordered; if the computed maximum is below the
            ' minimum, both become the minimum.
            _MaxGapXPx = Math.Max(_MinGapXPx, maxGapXPx)
            _GapYPx = Math.Max(0.0F, gapYPx)
            _MinWorkSizePx = Math.Max(1.0F, minWorkSizePx)
            ' Captured once so callers need not inspect the profile's mode themselves.
            _IsCollapsed = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext, ByVal availableBoundsPx As SKRect, ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTileBoxLayoutPlan

            ' Theme-driven entry point; the profile comes from the available bounds and size
            ' intent, judged against Thresholds.
            Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))

        End Function

        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTileBoxLayoutPlan
            ' A null profile is replaced by one resolved from an empty context, an empty size and
            ' the default size intent, so a plan is always produced.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim contentScale As Single = ClampScale(resolvedProfile.ContentScale, 0.62F, 1.28F)
            Dim gapScale As Single = ClampScale(resolvedProfile.GapScale, 0.55F, 1.2F)
            Dim chromeScale As Single = ClampScale(resolvedProfile.ChromeScale, 0.62F, 1.24F)
            ' Collapsed mode caps each scale below its normal range, e.g. a content scale of 1.1
            ' drops to 0.66 and a gap scale of 1.0 drops to 0.58.
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                contentScale = Math.Min(contentScale, 0.66F)
                gapScale = Math.Min(gapScale, 0.58F)
                chromeScale = Math.Min(chromeScale, 0.66F)
            End If

            ' Tile size is 92 scaled by DPI and content scale, then raised to a mode floor: 44 for
            ' Collapsed, 56 for Minimal, 72 otherwise, each times DpiScale. With DpiScale 1.5
            ' outside those two modes, content scale 1.0 gives 138, while 0.7 gives 96.6, which is
            ' lifted to the floor of 108.
            Dim metricTileSizePx As Single = 92.0F * resolvedProfile.DpiScale * contentScale
            metricTileSizePx = Math.Max(
                If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed,
                   44.0F * resolvedProfile.DpiScale,
                   If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal, 56.0F * resolvedProfile.DpiScale, 72.0F * resolvedProfile.DpiScale)),
                metricTileSizePx)
            Return New DRAVOLIOTileBoxLayoutPlan(
                resolvedProfile,
                contentScale,
                metricTileSizePx,
                8.0F * resolvedProfile.DpiScale * chromeScale,
                10.0F * resolvedProfile.DpiScale * gapScale,
                28.0F * resolvedProfile.DpiScale * gapScale,
                14.0F * resolvedProfile.DpiScale * gapScale,
                If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed,
                   18.0F * resolvedProfile.DpiScale,
                   40.0F * resolvedProfile.DpiScale))

        End Function

        ''' <summary>
        ''' NaN, infinite, zero or negative scales fall back to 1.0 rather than to the minimum, so 0
        ''' becomes 1.0 while 0.3 becomes the lower bound. Finite positive values are clamped into
        ''' the given range.
        ''' </summary>
        Private Shared Function ClampScale(ByVal value As Single, _
                                           ByVal minValue As Single, _
                                           ByVal maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class

End Namespace
