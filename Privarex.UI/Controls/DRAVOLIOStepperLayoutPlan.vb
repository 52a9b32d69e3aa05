' Converts a responsive layout profile into the pixel metrics a stepper draws with: circle size,
' text spacing and width, vertical step height, connector stroke, edge insets, and whether labels
' and descriptions are shown. Create resolves the profile from a theme context and pixel bounds,
' and CreateForLogical resolves it from a logical size at scale 1. Both use the shared Thresholds.
' The private constructor computes every metric once and exposes it through read-only properties,
' so a plan is an immutable snapshot that must be rebuilt when size or DPI changes.
Option Strict On

Imports System
Imports Privarex.UI.Animation
Imports Privarex.UI.Accessibility
Imports Privarex.UI.Behavior
Imports Privarex.UI.Composition
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Controls

    Friend NotInheritable Class DRAVOLIOStepperLayoutPlan

        ''' <summary>
        ''' Shared by both factories and by the constructor's fallback, so every stepper plan is
        ''' resolved against the same breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(420.0F, 86.0F, 310.0F, 70.0F, 210.0F, 54.0F, 116.0F, 32.0F)
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A Nothing profile falls back to one resolved from an empty context and empty size
            ' with the default intent, so the constructor always has a profile to read.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' The scales go through Clamp before use, so a bad profile value cannot shrink or blow
            ' up the metrics; for example, a ContentScale of 0.4 becomes 0.64 and NaN becomes 1.
            Dim contentScale As Single = Clamp(resolvedProfile.ContentScale, 0.64F, 1.25F)
            Dim chromeScale As Single = Clamp(resolvedProfile.ChromeScale, 0.64F, 1.25F)
            Dim compactGapScale As Single = Clamp(resolvedProfile.GapScale, 0.5F, 1.2F)

            Me.ResponsiveProfile = resolvedProfile
            Me.Dpi = resolvedProfile.DpiScale
            ' For example, DpiScale 1.5 with contentScale 1 gives max(21, 39) = 39 px, so RadiusPx
            ' is 19.5.
            Me.CircleDiameterPx = Math.Max(14.0F * resolvedProfile.DpiScale, 26.0F * resolvedProfile.DpiScale * contentScale)
            Me.RadiusPx = Me.CircleDiameterPx * 0.5F
            Me.TextGapPx = 8.0F * resolvedProfile.DpiScale * compactGapScale
            Me.TextMaxWidthPx = Math.Max(56.0F * resolvedProfile.DpiScale, 150.0F * resolvedProfile.DpiScale * contentScale)
            ' The first term keeps a step at least 8 DIP-scaled pixels taller than its circle: at
            ' DpiScale 1, content 1.25 and chrome 0.64, the diameter is 32.5, so 40.5 beats 58 ×
            ' 0.64 = 37.12.
            Me.VerticalStepHeightPx = Math.Max(Me.CircleDiameterPx + 8.0F * resolvedProfile.DpiScale, 58.0F * resolvedProfile.DpiScale * chromeScale)
            ' The 1-pixel floor keeps connectors visible at low DPI; at DpiScale 0.5 and chrome
            ' 0.64, 2 × 0.5 × 0.64 = 0.64 is raised to 1.
            Me.ConnectorStrokePx = Math.Max(1.0F, 2.0F * resolvedProfile.DpiScale * chromeScale)
            ' At gapScale 0.5 and DpiScale 1, 6 × 0.5 = 3 just meets the 3-pixel floor; the
            ' vertical inset below follows the same rule with a base of 8.
            Me.HorizontalEdgeInsetPx = Math.Max(3.0F * resolvedProfile.DpiScale, 6.0F * resolvedProfile.DpiScale * compactGapScale)
            Me.VerticalEdgeInsetPx = Math.Max(3.0F * resolvedProfile.DpiScale, 8.0F * resolvedProfile.DpiScale * compactGapScale)
            ' Descriptions drop out from compact mode downward, but labels stay until the profile
            ' is collapsed, so a compact stepper shows titles without descriptions.
            Me.ShowDescriptions = Not resolvedProfile.IsCompactOrSmaller
            Me.ShowLabels = Not resolvedProfile.IsCollapsed
            Me.IsCollapsed = resolvedProfile.IsCollapsed
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOStepperLayoutPlan
            Return New DRAVOLIOStepperLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Builds the integration context from the current runtime size profile at scale 1.0, so
        ''' sizes are read as logical units rather than theme pixels.
        ''' </summary>
        Friend Shared Function CreateForLogical(availableSizeDip As SKSize, sizeIntent As DRAVOLIOSize) As DRAVOLIOStepperLayoutPlan
            Dim context As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIORuntimeSizeProfileService.Current, 1.0F, Nothing)
            Return New DRAVOLIOStepperLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(context, availableSizeDip, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Non-finite or non-positive input returns the neutral 1 rather than minValue: -0.2 gives
        ''' 1, 0.3 gives 0.64 when minValue is 0.64, and 2 gives 1.25 when maxValue is 1.25.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property CircleDiameterPx As Single
        Friend ReadOnly Property RadiusPx As Single
        Friend ReadOnly Property TextGapPx As Single
        Friend ReadOnly Property TextMaxWidthPx As Single
        Friend ReadOnly Property VerticalStepHeightPx As Single
        Friend ReadOnly Property ConnectorStrokePx As Single
        Friend ReadOnly Property HorizontalEdgeInsetPx As Single
        Friend ReadOnly Property VerticalEdgeInsetPx As Single
        Friend ReadOnly Property ShowDescriptions As Boolean
        Friend ReadOnly Property ShowLabels As Boolean
        Friend ReadOnly Property IsCollapsed As Boolean
    End Class

End Namespace
