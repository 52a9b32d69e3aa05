' Builds a fixed layout plan for the property grid from a theme context, control bounds and size
' intent. Create resolves a responsive profile and derives a metric DPI from it. It then insets
' the bounds into a grid rectangle using the token helpers. The private constructor stands in for
' a null profile, floors the DPI and empties degenerate rectangles, so every instance the class
' builds comes through Create.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
    Friend NotInheritable Class DRAVOLIOPropertyGridLayoutPlan
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            DRAVOLIOPropertyGridTokens.DesiredSizeDip.Width,
            DRAVOLIOPropertyGridTokens.DesiredSizeDip.Height,
            320.0F,
            300.0F,
            DRAVOLIOPropertyGridTokens.MinimumSizeDip.Width,
            DRAVOLIOPropertyGridTokens.MinimumSizeDip.Height,
            150.0F,
            96.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, gridRectPx As SkiaSharp.SKRect)
            ' A null profile is replaced by one resolved from an empty context, an empty size and
            ' the default intent with the same thresholds, so DpiScale is always read from a real
            ' profile.
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.[Default], Thresholds))
            ResponsiveProfile = safeProfile
            PixelDpi = safeProfile.DpiScale
            ' The floor keeps later dip-to-pixel conversions from shrinking toward zero or going
            ' negative; for example, 0.1 becomes 0.25.
            Me.MetricDpi = Math.Max(0.25F, metricDpi)
            Me.GridRectPx = SanitizeRect(gridRectPx)
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property GridRectPx As SkiaSharp.SKRect

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, boundsPx As SkiaSharp.SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOPropertyGridLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' Example: a DpiScale of 1.5 with chrome 0.6 and content 0.5 averages 0.55, which
            ' clamps to 0.64 and gives 0.96. A NaN, infinite or non-positive average falls back to
            ' 1, leaving the raw DpiScale.
            Dim resolvedDpi As Single = profile.DpiScale * ClampScale((profile.ChromeScale + profile.ContentScale) * 0.5F, 0.64F, 1.2F)
            Dim resolvedGridRect As SkiaSharp.SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(boundsPx, resolvedDpi)
            ' A collapsed profile, or a rectangle no more than one pixel wide or tall (including
            ' one inverted by small bounds), yields an empty grid rect.
            If profile.IsCollapsed OrElse resolvedGridRect.Width <= 1.0F OrElse resolvedGridRect.Height <= 1.0F Then
                resolvedGridRect = SkiaSharp.SKRect.Empty
            End If

            Return New DRAVOLIOPropertyGridLayoutPlan(profile, resolvedDpi, resolvedGridRect)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        Private Shared Function SanitizeRect(rect As SkiaSharp.SKRect) As SkiaSharp.SKRect
            If rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return SkiaSharp.SKRect.Empty
            End If

            Return rect
        End Function
    End Class
End Namespace
