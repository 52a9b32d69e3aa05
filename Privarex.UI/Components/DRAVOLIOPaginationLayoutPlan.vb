' Converts a responsive layout profile into the pixel metrics a pagination control draws with,
' plus compact and collapsed flags. Create resolves the profile from theme, bounds and size intent
' against the shared Thresholds. The private constructor then computes every value once, so each
' instance is a fixed snapshot that must be rebuilt when those inputs change.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
Friend NotInheritable Class DRAVOLIOPaginationLayoutPlan
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(420.0F, 40.0F, 320.0F, 34.0F, 220.0F, 28.0F, 132.0F, 20.0F)

    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
        ' A Nothing profile falls back to one resolved from an empty context, empty size and the
        ' default size intent, so every property below still gets a value.
        Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))

        ResponsiveProfile = resolvedProfile
        Dpi = resolvedProfile.DpiScale
        ' Content scale is clamped before it multiplies DPI. For example, DpiScale 1.5 with
        ' ContentScale 2.0 gives 1.5 × 1.26 = 1.89, and a zero or NaN content scale counts as 1,
        ' giving 1.5.
        MetricDpi = resolvedProfile.DpiScale * Clamp(resolvedProfile.ContentScale, 0.64F, 1.26F)
        PaddingHorizontalPx = resolvedProfile.ChromeDipToPx(8.0F)
        PaddingVerticalPx = resolvedProfile.ChromeDipToPx(4.0F)
        NodeGapPx = resolvedProfile.GapDipToPx(5.0F)
        NodePaddingHorizontalPx = resolvedProfile.ChromeDipToPx(10.0F)
        ' Each width takes the larger of a DPI-only floor and the content-scaled size, so a small
        ' content scale cannot shrink nodes below the floor; at DpiScale 2 this node minimum is at
        ' least 36 px.
        NodeMinWidthPx = Math.Max(18.0F * resolvedProfile.DpiScale, resolvedProfile.ContentDipToPx(32.0F))
        NavigationNodeWidthPx = Math.Max(20.0F * resolvedProfile.DpiScale, resolvedProfile.ContentDipToPx(34.0F))
        SummaryNodeMinWidthPx = Math.Max(42.0F * resolvedProfile.DpiScale, resolvedProfile.ContentDipToPx(68.0F))
        NodeRadiusPx = Math.Max(4.0F * resolvedProfile.DpiScale, resolvedProfile.ChromeDipToPx(10.0F))
        FocusInflatePx = Math.Max(0.5F * resolvedProfile.DpiScale, resolvedProfile.GapDipToPx(1.0F))
        FocusStrokePx = Math.Max(1.0F, resolvedProfile.ChromeDipToPx(1.2F))
        PreferCompactNodes = resolvedProfile.IsCompactOrSmaller
        CollapseNodes = resolvedProfile.IsCollapsed
    End Sub

    Friend Shared Function Create(ctx As DRAVOLIOThemeContext, availableBoundsPx As SkiaSharp.SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOPaginationLayoutPlan
        Return New DRAVOLIOPaginationLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
    End Function

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property MetricDpi As Single
    Friend ReadOnly Property PaddingHorizontalPx As Single
    Friend ReadOnly Property PaddingVerticalPx As Single
    Friend ReadOnly Property NodeGapPx As Single
    Friend ReadOnly Property NodePaddingHorizontalPx As Single
    Friend ReadOnly Property NodeMinWidthPx As Single
    Friend ReadOnly Property NavigationNodeWidthPx As Single
    Friend ReadOnly Property SummaryNodeMinWidthPx As Single
    Friend ReadOnly Property NodeRadiusPx As Single
    Friend ReadOnly Property FocusInflatePx As Single
    Friend ReadOnly Property FocusStrokePx As Single
    Friend ReadOnly Property PreferCompactNodes As Boolean
    Friend ReadOnly Property CollapseNodes As Boolean

    Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
        ' Non-finite or non-positive input returns 1 rather than minValue, so a bad content scale
        ' leaves the metrics at plain DPI.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function
End Class
End Namespace
