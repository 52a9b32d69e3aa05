' An immutable snapshot of the notification panel's responsive profile, content scale and the
' pixel rectangle left for its list. Create resolves a profile from the theme, the bounds and the
' size intent against the shared thresholds. It then clamps the profile's scales and removes
' padding and the header band from the bounds. When the profile is collapsed or the remaining area
' is too small, the plan still carries its scales but has an empty content rect.
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Controls

    Friend NotInheritable Class DRAVOLIONotificationPanelLayoutPlan

        ''' <summary>
        ''' These thresholds are shared by every plan and also by the fallback profile built in the
        ''' constructor.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            430.0!,
            360.0!,
            360.0!,
            220.0!,
            320.0!,
            150.0!,
            220.0!,
            86.0!
        )

        Private Sub New(
            ByVal profile As DRAVOLIOResponsiveLayoutProfile,
            ByVal metricDpi As Single,
            ByVal contentRectPx As SkiaSharp.SKRect)

            ' A Nothing profile is replaced by one resolved from an empty context and size, so
            ' ResponsiveProfile and PixelDpi always have a value. MetricDpi is floored at 0.25 in
            ' case the incoming scale is very small or zero.
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                        DRAVOLIOSizeLayoutIntegrationContext.Empty,
                        SkiaSharp.SKSize.Empty,
                        DRAVOLIOSize.Default,
                        Thresholds))

            _ResponsiveProfile = resolvedProfile
            _PixelDpi = resolvedProfile.DpiScale
            _MetricDpi = Math.Max(0.25F, metricDpi)
            _ContentRectPx = SanitizeRect(contentRectPx)
        End Sub

        Friend Shared Function Create(
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal boundsPx As SkiaSharp.SKRect,
            ByVal sizeIntent As DRAVOLIOSize
        ) As DRAVOLIONotificationPanelLayoutPlan

            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                boundsPx,
                sizeIntent,
                Thresholds)
            ' Each scale is the DPI scale times a clamped profile factor. For example, DpiScale
            ' 1.5 with ContentScale 1.4 clamps the factor to 1.22, giving 1.83.
            Dim normalizedScale = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.22F)
            Dim normalizedChromeScale = profile.DpiScale * ClampScale(profile.ChromeScale, 0.62F, 1.2F)
            Dim normalizedGapScale = profile.DpiScale * ClampScale(profile.GapScale, 0.54F, 1.16F)
            Dim outerPadding = 16.0F * normalizedChromeScale
            Dim headerHeight = 34.0F * normalizedScale
            Dim headerGap = 10.0F * normalizedGapScale
            Dim left = boundsPx.Left + outerPadding
            ' The top skips 14 units of chrome, a 34-unit header and a 10-unit gap. At all scales
            ' 1, 400×300 bounds at the origin leave a content rect from (16, 58) to (384, 284).
            Dim top = boundsPx.Top + 14.0F * normalizedChromeScale + headerHeight + headerGap
            Dim right = boundsPx.Right - outerPadding
            Dim bottom = boundsPx.Bottom - outerPadding

            ' A collapsed or near-zero area yields an empty content rect instead of an inverted
            ' one.
            If profile.IsCollapsed OrElse right <= left + 1.0F OrElse bottom <= top + 1.0F Then
                Return New DRAVOLIONotificationPanelLayoutPlan(profile, normalizedScale, SkiaSharp.SKRect.Empty)
            End If

            Return New DRAVOLIONotificationPanelLayoutPlan(
                profile,
                normalizedScale,
                New SkiaSharp.SKRect(left, top, right, bottom))
        End Function

        Private Shared Function ClampScale(
            ByVal value As Single,
            ByVal minValue As Single,
            ByVal maxValue As Single
        ) As Single

            ' NaN, infinite or non-positive factors fall back to a neutral 1 rather than to the
            ' minimum.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        Private Shared Function SanitizeRect(ByVal rect As SkiaSharp.SKRect) As SkiaSharp.SKRect
            ' Rects one pixel or less in either dimension are reduced to Empty, so callers only
            ' need to test for Empty.
            If rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return SkiaSharp.SKRect.Empty
            Return rect
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property ContentRectPx As SkiaSharp.SKRect

    End Class

End Namespace
