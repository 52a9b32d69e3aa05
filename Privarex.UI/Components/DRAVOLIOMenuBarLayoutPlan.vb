' Computes a menu bar's layout geometry from a theme context, pixel bounds and size intent. Create
' resolves a responsive profile against the shared thresholds, derives a metric DPI from the
' profile's DPI and content scale, and insets the bounds by chrome-scaled padding. The private
' constructor then normalizes these values, falling back to a default profile and an empty content
' rect.
Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
	Friend NotInheritable Class DRAVOLIOMenuBarLayoutPlan

		''' <summary>
		''' Used both by Create and by the constructor's fallback profile, so both resolve against
		''' the same thresholds.
		''' </summary>
		Friend Shared ReadOnly Thresholds As _
			New DRAVOLIOResponsiveLayoutThresholds(760.0F, 42.0F, 360.0F, 32.0F, 220.0F, 22.0F, 128.0F, 14.0F)

		Friend ReadOnly Property ResponsiveProfile() As DRAVOLIOResponsiveLayoutProfile
		Friend ReadOnly Property PixelDpi() As Single
		Friend ReadOnly Property MetricDpi() As Single
		Friend ReadOnly Property ContentRectPx() As SKRect

		Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, contentRectPx As SKRect)
			' A Nothing profile is replaced by one resolved from an empty logical size with the
			' default size intent.
			_ResponsiveProfile = If(
				profile,
				DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
					DRAVOLIOSizeLayoutIntegrationContext.Empty,
					SKSize.Empty,
					DRAVOLIOSize.Default,
					Thresholds))
			_PixelDpi = _ResponsiveProfile.DpiScale
			' Keeps the metric DPI at least 0.25 even when the profile's DpiScale is zero.
			_MetricDpi = Math.Max(0.25F, metricDpi)
			' Any content rect of 1 px or less in width or height becomes empty.
			_ContentRectPx = If(contentRectPx.Width > 1.0F AndAlso contentRectPx.Height > 1.0F, contentRectPx, SKRect.Empty)
		End Sub

		Friend Shared Function Create(
			ctx As DRAVOLIOThemeContext,
			boundsPx As SKRect,
			sizeIntent As DRAVOLIOSize) As DRAVOLIOMenuBarLayoutPlan
			Dim profile As DRAVOLIOResponsiveLayoutProfile =
				DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
			Dim metricDpi As Single = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.2F)
			Dim chromeMetricScale As Single = profile.DpiScale * ClampScale(profile.ChromeScale, 0.62F, 1.18F)
			' Insets 7 chrome units horizontally and 5 vertically. With DpiScale 2 and ChromeScale
			' 1, that is 14 px left and right and 10 px top and bottom.
			Dim contentRectPx As New SKRect(
				boundsPx.Left + (7.0F * chromeMetricScale),
				boundsPx.Top + (5.0F * chromeMetricScale),
				boundsPx.Right - (7.0F * chromeMetricScale),
				boundsPx.Bottom - (5.0F * chromeMetricScale))
			If profile.IsCollapsed Then contentRectPx = SKRect.Empty
			Return New DRAVOLIOMenuBarLayoutPlan(profile, metricDpi, contentRectPx)
		End Function

		Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
			' NaN, infinite or non-positive scales return 1 rather than the minimum. With the
			' content bounds, 0 gives 1 while 0.3 gives 0.66.
			If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
			Return Math.Max(minValue, Math.Min(maxValue, value))
		End Function

	End Class
End Namespace
