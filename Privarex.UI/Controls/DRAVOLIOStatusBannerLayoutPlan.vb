' Turns a theme context, pixel bounds and size intent into a fixed banner layout plan. Create
' resolves a responsive profile with the shared Thresholds and scales its DPI by a clamped mean of
' the chrome and content scales to get the metric DPI. It also decides whether the icon fits. The
' private constructor stores these values once, and the properties only read them back.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Stable immutable layout snapshot for one StatusBanner render/hit-test pass.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOStatusBannerLayoutPlan

        ''' <summary>
        ''' A single instance is shared by every plan and used on both the theme path in Create and
        ''' the fallback path in the constructor, so editing these values changes both.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            520.0F, 86.0F,
            320.0F, 72.0F,
            220.0F, 48.0F,
            128.0F, 28.0F)

        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _PixelDpi As Single
        Private _MetricDpi As Single
        Private _ShowIcon As Boolean

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property PixelDpi As Single
            Get
                Return _PixelDpi
            End Get
        End Property

        Friend ReadOnly Property MetricDpi As Single
            Get
                Return _MetricDpi
            End Get
        End Property

        Friend ReadOnly Property ShowIcon As Boolean
            Get
                Return _ShowIcon
            End Get
        End Property

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, showIcon As Boolean)
            ' A null profile is replaced by one resolved from an empty context and empty size, so
            ' the properties never hand out a null profile.
            Dim resolvedProfile = If(profile,
                                     DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                 SKSize.Empty,
                                                                                 DRAVOLIOSize.Default,
                                                                                 Thresholds))

            _ResponsiveProfile = resolvedProfile
            _PixelDpi = resolvedProfile.DpiScale
            ' MetricDpi is floored at 0.25, while PixelDpi keeps the profile's raw scale.
            _MetricDpi = Math.Max(0.25F, metricDpi)
            _ShowIcon = showIcon
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                                       boundsPx As SKRect,
                                       sizeIntent As DRAVOLIOSize,
                                       requestedIcon As Boolean) As DRAVOLIOStatusBannerLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)

            Dim dpi = profile.DpiScale
            ' For example, a chrome scale of 1.0 and a content scale of 1.6 average to 1.3, which
            ' is clamped to 1.22. With a DPI scale of 2, the metric DPI becomes 2.44.
            Dim metricScale = ClampScale((profile.ChromeScale + profile.ContentScale) * 0.5F, 0.66F, 1.22F)
            Dim effectiveDpi = dpi * metricScale

            ' The icon needs a request, a profile above minimal, and at least 210 scaled by DPI,
            ' which is 420 pixels at a scale of 2.
            Dim showIcon = requestedIcon AndAlso
                           Not profile.IsMinimalOrSmaller AndAlso
                           boundsPx.Width >= 210.0F * dpi

            Return New DRAVOLIOStatusBannerLayoutPlan(profile, effectiveDpi, showIcon)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            ' NaN, infinite or non-positive input yields the neutral 1.0 rather than the lower
            ' bound.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

    End Class

End Namespace
