' Turns a responsive layout profile into the breadcrumb's pixel metrics. Create resolves the
' profile from the theme context, the available bounds and the size intent, and then the private
' constructor computes every measurement once. The result is an immutable snapshot that callers
' read instead of converting DIPs themselves. A null profile is replaced by one resolved from an
' empty context and size with the default size intent.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Decision de layout del breadcrumb: contexto de layout existente.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBreadcrumbLayoutPlan
        ''' <summary>
        ''' Both resolver calls use these thresholds, so theme-based and fallback profiles are
        ''' judged against the same breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(360.0F, 36.0F, 260.0F, 30.0F, 170.0F, 24.0F, 88.0F, 16.0F)
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property PaddingHorizontalPx As Single
        Friend ReadOnly Property PaddingVerticalPx As Single
        Friend ReadOnly Property ItemPaddingHorizontalPx As Single
        Friend ReadOnly Property SeparatorWidthPx As Single
        Friend ReadOnly Property SeparatorGapPx As Single
        Friend ReadOnly Property ItemRadiusPx As Single
        Friend ReadOnly Property FocusInflatePx As Single
        Friend ReadOnly Property FocusStrokePx As Single
        Friend ReadOnly Property CollapseToTailOnly As Boolean

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' The fallback means no property below ever reads members from Nothing; without it a
            ' missing profile would throw during construction.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ResponsiveProfile = resolvedProfile
            Dpi = resolvedProfile.DpiScale
            ' The content scale is bounded before it multiplies DPI. With DpiScale 2 and
            ' ContentScale 1.5 this gives 2 × 1.24 = 2.48, while a zero or NaN content scale
            ' counts as 1 and gives 2.
            MetricDpi = resolvedProfile.DpiScale * Clamp(resolvedProfile.ContentScale, 0.64F, 1.24F)
            PaddingHorizontalPx = resolvedProfile.ChromeDipToPx(8.0F)
            PaddingVerticalPx = resolvedProfile.ChromeDipToPx(4.0F)
            ItemPaddingHorizontalPx = resolvedProfile.ChromeDipToPx(9.0F)
            SeparatorWidthPx = resolvedProfile.ContentDipToPx(12.0F)
            SeparatorGapPx = resolvedProfile.GapDipToPx(3.5F)
            ' Each floor keeps radius, focus inflation and stroke visible when the profile's
            ' conversions return small values. At DpiScale 2 the radius is at least 6 px and the
            ' focus inflation at least 1 px, and the stroke never drops below 1 px.
            ItemRadiusPx = Math.Max(3.0F * resolvedProfile.DpiScale, resolvedProfile.ChromeDipToPx(9.0F))
            FocusInflatePx = Math.Max(0.5F * resolvedProfile.DpiScale, resolvedProfile.GapDipToPx(1.0F))
            FocusStrokePx = Math.Max(1.0F, resolvedProfile.ChromeDipToPx(1.2F))
            ' The tail-only collapse follows directly from whether the resolved profile is
            ' collapsed, so the breakpoints in Thresholds decide it.
            CollapseToTailOnly = resolvedProfile.IsCollapsed
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOBreadcrumbLayoutPlan
            Return New DRAVOLIOBreadcrumbLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Invalid or non-positive input returns 1.0 rather than the minimum, so a broken scale
        ''' behaves as neutral instead of shrinking to 0.64.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function
    End Class
End Namespace
