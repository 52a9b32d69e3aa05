Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
''' <summary>
''' Immutable sizing decisions for one grid layout. Every pixel value is clamped when it is built,
''' so callers can use it without further checks.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridLayoutPlan

    ''' <summary>
    ''' Kept exactly as the resolver returned it, so callers can read the same profile that drove
    ''' the visibility and sizing decisions below.
    ''' </summary>
    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    ''' <summary>
    ''' Dpi multiplied by the profile's metric scale; headers, rows and insets are sized from this
    ''' rather than from Dpi.
    ''' </summary>
    Friend ReadOnly Property MetricDpi As Single
    ''' <summary>
    ''' Zero whenever ShowHeader is false, so callers can add it to offsets without checking
    ''' visibility.
    ''' </summary>
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property RowHeightPx As Single
    Friend ReadOnly Property SurfaceInsetPx As Single
    Friend ReadOnly Property ContentInsetPx As Single
    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowRowSelector As Boolean
    Friend ReadOnly Property ShowSummaryFooter As Boolean

    Private Sub New(
    responsiveProfile As DRAVOLIOResponsiveLayoutProfile,
    dpi As Single,
    metricDpi As Single,
    headerHeightPx As Single,
    rowHeightPx As Single,
    surfaceInsetPx As Single,
    contentInsetPx As Single,
    showHeader As Boolean,
    showRowSelector As Boolean,
    showSummaryFooter As Boolean)
        ' Scales are sanitized and sizes floored again here, so the guarantees in the class
        ' summary hold for any arguments, not only for values from Create.
        Me.ResponsiveProfile = responsiveProfile
        Me.Dpi = SanitizeScale(dpi)
        Me.MetricDpi = SanitizeScale(metricDpi)
        Me.HeaderHeightPx = Math.Max(0.0F, headerHeightPx)
        Me.RowHeightPx = Math.Max(1.0F, rowHeightPx)
        Me.SurfaceInsetPx = Math.Max(0.0F, surfaceInsetPx)
        Me.ContentInsetPx = Math.Max(0.0F, contentInsetPx)
        Me.ShowHeader = showHeader
        Me.ShowRowSelector = showRowSelector
        Me.ShowSummaryFooter = showSummaryFooter
    End Sub

    Friend Shared Function Create(
    ctx As DRAVOLIOThemeContext,
    boundsPx As SKRect,
    sizeIntent As DRAVOLIOSize,
    headerHeightDip As Single,
    rowHeightDip As Single) As DRAVOLIODataGridLayoutPlan
        Dim dpi As Single = ResolveDpi(ctx)
        ' Fixed thresholds are built on each call and, together with the bounds and size intent,
        ' decide the profile that drives every later choice.
        Dim thresholds As New DRAVOLIOResponsiveLayoutThresholds(520.0F, 320.0F, 420.0F, 260.0F, 320.0F, 190.0F, 220.0F, 120.0F)
        Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, thresholds)
        ' Metric scale is clamped to 0.68..1.24 and capped at 0.68 when collapsed. For example,
        ' dpi 2 with scale 1.3 gives 2.48.
        Dim metricDpi As Single = dpi * ResolveMetricScale(profile)
        ' Header needs the larger of two heights. At dpi 1.5 and metricDpi 1.02 that is max(54,
        ' 24.48) = 54 px.
        Dim showHeader As Boolean = Not profile.IsCollapsed AndAlso boundsPx.Height >= Math.Max(36.0F * dpi, 24.0F * metricDpi)
        ' The row selector also needs width: at dpi 1.5 that is at least 270 px.
        Dim showRowSelector As Boolean = profile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso boundsPx.Width >= 180.0F * dpi
        ' The footer depends only on the profile, not on the bounds.
        Dim showSummaryFooter As Boolean = Not profile.IsMinimalOrSmaller

        ' Row height is floored at 16 px per dpi unit: at dpi 1 with metric scale 0.68, a 20 dip
        ' row gives 13.6 and is raised to 16.
        Return New DRAVOLIODataGridLayoutPlan(
            profile,
            dpi,
            metricDpi,
            If(showHeader, Math.Max(1.0F, headerHeightDip * metricDpi), 0.0F),
            Math.Max(16.0F * dpi, rowHeightDip * metricDpi),
            DataGridTokens.ToPx(1.0F, metricDpi),
            DataGridTokens.ToPx(6.0F, metricDpi),
            showHeader,
            showRowSelector,
            showSummaryFooter)
    End Function

    Private Shared Function ResolveMetricScale(profile As DRAVOLIOResponsiveLayoutProfile) As Single
        If profile Is Nothing Then Return 1.0F

        ' The smaller of the chrome and gap scales is used for every grid metric, so whichever is
        ' tighter governs.
        Dim scale As Single = Math.Min(profile.ChromeScale, profile.GapScale)
        If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then scale = Math.Min(scale, 0.68F)
        Return Math.Min(1.24F, Math.Max(0.68F, scale))
    End Function

    ''' <summary>
    ''' Without a theme context, layout falls back to a scale of 1.
    ''' </summary>
    Private Shared Function ResolveDpi(ctx As DRAVOLIOThemeContext) As Single
        If ctx Is Nothing Then Return 1.0F
        Return SanitizeScale(ctx.Dpi)
    End Function

    Private Shared Function SanitizeScale(value As Single) As Single
        ' NaN, infinite, zero or negative scales fall back to 1, so every pixel size stays finite.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If
        Return value
    End Function

End Class
End Namespace
