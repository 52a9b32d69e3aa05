' Converts toolbar metrics from device-independent pixels into device pixels through a responsive
' layout profile. The theme-based Create resolves a profile from the theme, bounds and size
' intent, then delegates to the profile-based Create. That overload clamps the profile's scales,
' tightens them further in Collapsed mode, and multiplies each sanitized DIP value by DpiScale and
' the matching scale. The private constructor clamps the pixel values again and records the
' profile, Dpi and MetricDpi. The result is read-only. The shared Thresholds feed both profile
' resolution and the fallback used for a null profile.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
    Friend NotInheritable Class DRAVOLIOToolbarLayoutPlan
        ''' <summary>
        ''' One threshold set serves both the theme path in Create and the null-profile fallback, so
        ''' changing it affects both routes.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(360.0!, 44.0!, 260.0!, 36.0!, 180.0!, 28.0!, 96.0!, 18.0!)

        Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                        ByVal horizontalPaddingPx As Single,
                        ByVal verticalInsetPx As Single,
                        ByVal gapPx As Single,
                        ByVal itemHeightPx As Single,
                        ByVal cornerRadiusPx As Single)
            ' Repeats the fallback from Create so that the constructor never stores a null
            ' profile, even if it is reached with Nothing.
            Dim effectiveProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _ResponsiveProfile = effectiveProfile
            _Dpi = effectiveProfile.DpiScale
            ' Uses ContentScale clamped to [0.64, 1.28] but without the Collapsed cap applied in
            ' Create. For example, DpiScale 1.5 with ContentScale 2 gives 1.5 × 1.28 = 1.92.
            _MetricDpi = effectiveProfile.DpiScale * Math.Max(0.64F, Math.Min(1.28F, effectiveProfile.ContentScale))
            ' Pixel values are clamped a second time here. Item height and corner radius are kept
            ' at least 1 px even if a caller passes zero.
            _HorizontalPaddingPx = Math.Max(0.0!, horizontalPaddingPx)
            _VerticalInsetPx = Math.Max(0.0!, verticalInsetPx)
            _GapPx = Math.Max(0.0!, gapPx)
            _ItemHeightPx = Math.Max(1.0!, itemHeightPx)
            _CornerRadiusPx = Math.Max(1.0!, cornerRadiusPx)
            _IsCollapsed = effectiveProfile.IsCollapsed
        End Sub

        Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext,
                                      ByVal availableBoundsPx As SKRect,
                                      ByVal sizeIntent As DRAVOLIOSize,
                                      ByVal horizontalPaddingDip As Single,
                                      ByVal verticalInsetDip As Single,
                                      ByVal gapDip As Single,
                                      ByVal itemHeightDip As Single) As DRAVOLIOToolbarLayoutPlan
            Return Create(
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds),
                horizontalPaddingDip,
                verticalInsetDip,
                gapDip,
                itemHeightDip)
        End Function

        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                                      ByVal horizontalPaddingDip As Single,
                                      ByVal verticalInsetDip As Single,
                                      ByVal gapDip As Single,
                                      ByVal itemHeightDip As Single) As DRAVOLIOToolbarLayoutPlan
            Dim effectiveProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' Clamping keeps a profile with an extreme scale from making the chrome or content
            ' vanish or balloon. Gap has its own, wider range of [0.5, 1.24].
            Dim chromeScale As Single = Math.Max(0.64F, Math.Min(1.28F, effectiveProfile.ChromeScale))
            Dim contentScale As Single = Math.Max(0.64F, Math.Min(1.28F, effectiveProfile.ContentScale))
            Dim gapScale As Single = Math.Max(0.5F, Math.Min(1.24F, effectiveProfile.GapScale))

            ' Collapsed mode caps the scales rather than replacing them, so a profile already
            ' below a cap keeps its own smaller value. For example, chrome 1.0 becomes 0.68, but
            ' 0.66 stays 0.66.
            If effectiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.68F)
                contentScale = Math.Min(contentScale, 0.68F)
                gapScale = Math.Min(gapScale, 0.58F)
            End If

            ' The floor is 8 DIP at the current DPI. For example, item height 34 at DpiScale 1.5
            ' with the collapsed content scale 0.68 gives 34.68 px, which is above the 12 px
            ' floor.
            Dim resolvedItemHeightPx As Single = Math.Max(8.0! * effectiveProfile.DpiScale, SanitizeDip(itemHeightDip) * effectiveProfile.DpiScale * contentScale)
            ' The corner radius is 6 DIP scaled by chrome, with a floor of 4 DIP. At DpiScale 1
            ' with chrome 0.68 that gives Max(4, 4.08) = 4.08.
            Return New DRAVOLIOToolbarLayoutPlan(
                effectiveProfile,
                SanitizeDip(horizontalPaddingDip) * effectiveProfile.DpiScale * chromeScale,
                SanitizeDip(verticalInsetDip) * effectiveProfile.DpiScale * chromeScale,
                SanitizeDip(gapDip) * effectiveProfile.DpiScale * gapScale,
                resolvedItemHeightPx,
                Math.Max(4.0! * effectiveProfile.DpiScale, 6.0! * effectiveProfile.DpiScale * chromeScale))
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile

        Friend ReadOnly Property Dpi As Single

        Friend ReadOnly Property MetricDpi As Single

        Friend ReadOnly Property HorizontalPaddingPx As Single

        Friend ReadOnly Property VerticalInsetPx As Single

        Friend ReadOnly Property GapPx As Single

        Friend ReadOnly Property ItemHeightPx As Single

        Friend ReadOnly Property CornerRadiusPx As Single

        Friend ReadOnly Property IsCollapsed As Boolean

        ''' <summary>
        ''' NaN, either infinity and negative values all map to 0. An infinite padding therefore
        ''' collapses to none instead of propagating through the multiplications.
        ''' </summary>
        Private Shared Function SanitizeDip(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0! Then Return 0.0!
            Return value
        End Function
    End Class
End Namespace
