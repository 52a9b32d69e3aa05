' Resolves the responsive profile for a split view and derives from it the DPI scale, a
' content-scaled metric DPI and an outer padding in pixels. Create is the entry point: it asks the
' responsive resolver for a profile using the shared Thresholds and computes the scaled values. It
' then hands them to the private constructor, which applies final floors and stores them
' read-only.
Imports Privarex.UI.Layout
Imports Privarex.UI.Threading
Imports Privarex.UI.Theming

Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOSplitViewLayoutPlan

    ''' <summary>
    ''' One threshold set is shared by Create and by the constructor's fallback profile, so both
    ''' resolve against the same values.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        900.0F,
        460.0F,
        720.0F,
        280.0F,
        520.0F,
        190.0F,
        260.0F,
        110.0F)

    Private ReadOnly _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Private ReadOnly _PixelDpi As Single
    Private ReadOnly _MetricDpi As Single
    Private ReadOnly _PaddingPx As Single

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

    Friend ReadOnly Property PaddingPx As Single
        Get
            Return _PaddingPx
        End Get
    End Property

    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                    metricDpi As Single,
                    paddingPx As Single)
        ' A missing profile is replaced by one resolved from an empty context, an empty size and
        ' the default size intent, so the DpiScale read below has a profile to come from.
        Dim normalized As DRAVOLIOResponsiveLayoutProfile = If(profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

        _ResponsiveProfile = normalized
        _PixelDpi = normalized.DpiScale
        ' Metric DPI is floored at 0.25 and padding at zero, whatever Create computed.
        _MetricDpi = Math.Max(0.25F, metricDpi)
        _PaddingPx = Math.Max(0.0F, paddingPx)
    End Sub

    Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                                  boundsPx As SKRect,
                                  sizeIntent As DRAVOLIOSize) As DRAVOLIOSplitViewLayoutPlan
        Dim profile As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)

        ' Example: DpiScale 1.5 and ContentScale 2.0, which clamps to 1.24, give a metric DPI of
        ' 1.86. For padding, DpiScale 2 and ChromeScale 1 give 18 × 2 × 1 = 36 px.
        Dim metricDpi As Single = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.24F)
        Dim paddingPx As Single = 18.0F * profile.DpiScale * ClampScale(profile.ChromeScale, 0.62F, 1.22F)

        ' A collapsed profile caps padding at 4 px per DPI unit, so the 36 px example above
        ' becomes 8 px.
        If profile.IsCollapsed Then
            paddingPx = Math.Min(paddingPx, 4.0F * profile.DpiScale)
        End If

        Return New DRAVOLIOSplitViewLayoutPlan(profile, metricDpi, paddingPx)
    End Function

    ''' <summary>
    ''' Non-finite or non-positive scales fall back to the neutral 1.0 rather than the minimum, so a
    ''' bad profile value leaves the base size unscaled.
    ''' </summary>
    Private Shared Function ClampScale(value As Single,
                                       minValue As Single,
                                       maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        Return Math.Max(minValue, Math.Min(maxValue, value))
    End Function

End Class
End Namespace
