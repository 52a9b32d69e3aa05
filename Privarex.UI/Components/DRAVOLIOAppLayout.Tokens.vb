' Turns a theme context, pixel bounds and a size intent into one immutable plan for an app-layout
' snapshot. Create asks the responsive resolver for a profile using the shared Thresholds, then
' derives a content-scaled DPI, chrome-scaled padding, a mode label and three visibility flags.
' All of these go through the private constructor, which also floors or defaults them. ClampScale
' keeps the profile's scale factors inside fixed bands before they are multiplied in.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Stores the resolved DPI and metrics used while preparing one
    ''' app-layout snapshot.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAppLayoutLayoutPlan

        ''' <summary>
        ''' Create and the constructor's fallback both use this one set of thresholds, so a fallback
        ''' profile is resolved with the same breakpoints as a themed one.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            1040.0F,
            520.0F,
            720.0F,
            320.0F,
            540.0F,
            210.0F,
            260.0F,
            120.0F
        )

        Private Sub New(
            responsiveProfile As DRAVOLIOResponsiveLayoutProfile,
            metricDpi As Single,
            paddingPx As Single,
            modeText As String,
            showNavigation As Boolean,
            showDetails As Boolean,
            showStatusBar As Boolean
        )
            ' When no profile is supplied, a fallback is resolved from an empty integration
            ' context, an empty size and the default size intent, so ResponsiveProfile is never
            ' Nothing.
            Dim profile = If(responsiveProfile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds
            ))
            Me.ResponsiveProfile = profile
            ' PixelDpi keeps the profile's raw DpiScale. MetricDpi receives the content-scaled
            ' value that Create passes as its metricDpi argument.
            Me.PixelDpi = profile.DpiScale
            ' Floors the DPI at 0.25 so that later divisions by it stay finite. A zero or negative
            ' input becomes 0.25.
            Me.MetricDpi = Math.Max(0.25F, metricDpi)
            Me.PaddingPx = Math.Max(0.0F, paddingPx)
            ' A null or blank mode falls back to "Compact", the narrowest label.
            Me.ModeText = If(String.IsNullOrWhiteSpace(modeText), "Compact", modeText)
            Me.ShowNavigation = showNavigation
            Me.ShowDetails = showDetails
            Me.ShowStatusBar = showStatusBar
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property ModeText As String
        Friend ReadOnly Property ShowNavigation As Boolean
        Friend ReadOnly Property ShowDetails As Boolean
        Friend ReadOnly Property ShowStatusBar As Boolean

        Friend Shared Function Create(
            ctx As DRAVOLIOThemeContext,
            boundsPx As SKRect,
            sizeIntent As DRAVOLIOSize,
            requestedNavigation As Boolean,
            requestedDetails As Boolean,
            requestedStatusBar As Boolean
        ) As DRAVOLIOAppLayoutLayoutPlan
            Dim responsiveProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                boundsPx,
                sizeIntent,
                Thresholds
            )
            ' Example: with DpiScale 2 and ContentScale 1.5, the clamp gives 1.24, so pixelDpi is
            ' 2.48. A NaN or zero ContentScale counts as 1, which gives 2.
            Dim pixelDpi As Single = responsiveProfile.DpiScale * ClampScale(responsiveProfile.ContentScale, 0.66F, 1.24F)
            Dim chromeScale As Single = ClampScale(responsiveProfile.ChromeScale, 0.62F, 1.22F)
            ' The chrome scale is clamped separately, so padding follows the chrome band and not
            ' the content band.
            Dim paddingPx As Single = AppLayoutTokens.PaddingDip * responsiveProfile.DpiScale * chromeScale

            If responsiveProfile.IsCollapsed Then
                ' Collapsed layouts cap padding at 4 DIP. At DpiScale 1.5 that is 6 px, whatever
                ' the scaled token would give.
                paddingPx = Math.Min(paddingPx, 4.0F * responsiveProfile.DpiScale)
            End If

            ' Without a positive available width, the width is recovered from the pixel bounds.
            ' Example: 1200 px at DpiScale 1.5 gives 800 DIP.
            Dim dipWidth As Single = If(
                responsiveProfile.AvailableSizeDip.Width > 0.0F,
                responsiveProfile.AvailableSizeDip.Width,
                boundsPx.Width / Math.Max(0.25F, responsiveProfile.DpiScale)
            )
            Dim modeText As String

            ' Collapsed and Minimal profiles are always "Compact" whatever the width. Otherwise
            ' the same breakpoints as DRAVOLIOAppLayoutPolicy.ResolveMode apply, and each boundary
            ' value belongs to the wider band.
            If responsiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed OrElse
               responsiveProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal Then
                modeText = "Compact"
            ElseIf dipWidth < AppLayoutTokens.MediumBreakpointDip Then
                modeText = "Compact"
            ElseIf dipWidth < AppLayoutTokens.WideBreakpointDip Then
                modeText = "Balanced"
            Else
                modeText = "Wide"
            End If

            ' Each section appears only when it was requested and the profile is large enough for
            ' it. Navigation drops only at Collapsed, details at Compact or smaller, and the
            ' status bar at Minimal or smaller.
            Dim showNavigation As Boolean = requestedNavigation AndAlso
                                            Not responsiveProfile.IsCollapsed
            Dim showDetails As Boolean = requestedDetails AndAlso
                                         Not responsiveProfile.IsCompactOrSmaller
            Dim showStatusBar As Boolean = requestedStatusBar AndAlso
                                           Not responsiveProfile.IsMinimalOrSmaller

            Return New DRAVOLIOAppLayoutLayoutPlan(
                responsiveProfile,
                pixelDpi,
                paddingPx,
                modeText,
                showNavigation,
                showDetails,
                showStatusBar
            )
        End Function

        ''' <summary>
        ''' Non-finite and non-positive inputs map to the neutral 1.0, not to minValue. Example: 0
        ''' gives 1.0, while 0.3 gives 0.66 in the content band.
        ''' </summary>
        Private Shared Function ClampScale(
            value As Single,
            minValue As Single,
            maxValue As Single
        ) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

    End Class
End Namespace
