' Derives a responsive profile for the explorer from the theme, bounds and size intent using fixed
' breakpoint thresholds, then condenses it into one layout scale for the layout calculator.
' Collapsed profiles are capped to a smaller scale, and the final scale is clamped to 0.62–1.22.
Imports System
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOFileExplorerResponsiveLayoutPlan

    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(780.0F, 520.0F, 560.0F, 360.0F, 380.0F, 240.0F, 220.0F, 140.0F)

    ''' <summary>
    ''' A missing profile is replaced by one resolved from an empty context and size with default
    ''' sizing.
    ''' </summary>
    Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile, ByVal layoutScale As Single)
        Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ResponsiveProfile = safeProfile
        LayoutScale = ClampScale(layoutScale, 0.62F, 1.22F)
    End Sub

    Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext,
                                  ByVal boundsPx As SKRect,
                                  ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFileExplorerResponsiveLayoutPlan
        Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
        ' The scale is the mean of the three profile scales. For example, 1.0, 0.9 and 0.8 give
        ' 0.9, which a collapsed profile lowers to 0.66.
        Dim layoutScale As Single = (profile.ChromeScale + profile.GapScale + profile.ContentScale) / 3.0F
        If profile.IsCollapsed Then
            layoutScale = Math.Min(layoutScale, 0.66F)
        End If

        Return New DRAVOLIOFileExplorerResponsiveLayoutPlan(profile, layoutScale)
    End Function

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property LayoutScale As Single

    ''' <summary>
    ''' Invalid or non-positive values mean 1, before the range clamp.
    ''' </summary>
    Private Shared Function ClampScale(ByVal value As Single, ByVal minValue As Single, ByVal maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        Return Math.Max(minValue, Math.Min(maxValue, value))
    End Function

End Class
End Namespace
