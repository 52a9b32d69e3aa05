' Holds the responsive profile and derived scales for a tab control layout, resolved against one
' threshold set shared by every plan. Create resolves the profile from the theme context, pixel
' bounds and size intent. The constructor then takes Dpi from the profile's DpiScale and MetricDpi
' from DpiScale times a clamped ContentScale.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
Friend NotInheritable Class DRAVOLIOTabControlLayoutPlan

    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(360.0F, 40.0F, 260.0F, 34.0F, 180.0F, 27.0F, 96.0F, 18.0F)

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property MetricDpi As Single

    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
        ' A null profile falls back to one resolved from an empty context and size with the
        ' default intent.
        Dim resolved = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        _ResponsiveProfile = resolved
        _Dpi = resolved.DpiScale
        ' Example: DpiScale 2 and ContentScale 1.5, clamped to 1.24, give MetricDpi 2.48; a NaN,
        ' infinite or non-positive ContentScale counts as 1.0, so MetricDpi equals Dpi.
        _MetricDpi = resolved.DpiScale * Clamp(resolved.ContentScale, 0.66F, 1.24F)
    End Sub

    Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                                  availableBoundsPx As SKRect,
                                  sizeIntent As DRAVOLIOSize) As DRAVOLIOTabControlLayoutPlan
        Return New DRAVOLIOTabControlLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(
                                           ctx,
                                           availableBoundsPx,
                                           sizeIntent,
                                           Thresholds))
    End Function

    Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then
            Return 1.0F
        End If

        Return Math.Min(maxValue, Math.Max(minValue, value))
    End Function
End Class
End Namespace
