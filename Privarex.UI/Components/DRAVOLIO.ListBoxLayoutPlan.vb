' Builds a list box's pixel sizing from a responsive layout profile. Create either resolves the
' profile from the theme and available bounds or takes one directly, then turns its DPI, content
' scale and chrome scale into a row height and surface padding. A missing profile is replaced by
' the one resolved for an empty logical size with default sizing, so every plan has a usable
' profile.
Imports Privarex.UI.Layout
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
Friend NotInheritable Class DRAVOLIOListBoxLayoutPlan

    ''' <summary>
    ''' Breakpoints passed to the responsive resolver both for theme-based profiles and for the
    ''' fallback profile.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        260.0F,
        220.0F,
        200.0F,
        150.0F,
        140.0F,
        92.0F,
        82.0F,
        42.0F)

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property RowHeightPx As Single
    Friend ReadOnly Property SurfacePaddingPx As Single
    Friend ReadOnly Property IsCollapsed As Boolean

    ''' <summary>
    ''' The constructor clamps again, so a plan never holds a row height under 1 px or negative
    ''' padding, whatever the caller passes.
    ''' </summary>
    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, rowHeightPx As Single, surfacePaddingPx As Single)
        Dim resolvedProfile = If(
            profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        Me.ResponsiveProfile = resolvedProfile
        Me.Dpi = resolvedProfile.DpiScale
        Me.RowHeightPx = Math.Max(1.0F, rowHeightPx)
        Me.SurfacePaddingPx = Math.Max(0.0F, surfacePaddingPx)
        Me.IsCollapsed = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
    End Sub

    Friend Shared Function Create(ctx As DRAVOLIOThemeContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOListBoxLayoutPlan
        Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
    End Function

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOListBoxLayoutPlan
        Dim resolvedProfile = If(
            profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ' A NaN, infinite or non-positive scale becomes 1.0 before any collapsed cap applies.
        Dim contentScale = ClampScale(resolvedProfile.ContentScale, 0.62F, 1.28F)
        Dim chromeScale = ClampScale(resolvedProfile.ChromeScale, 0.62F, 1.24F)
        ' In collapsed mode both scales are capped, so even a 1.0 fallback ends up at 0.68 and
        ' 0.66.
        If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            contentScale = Math.Min(contentScale, 0.68F)
            chromeScale = Math.Min(chromeScale, 0.66F)
        End If

        ' The 28 DIP floor stops small content scales from shrinking rows; at DPI 2 no row is
        ' shorter than 56 px.
        Dim rowHeight = Math.Max(28.0F * resolvedProfile.DpiScale, CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * resolvedProfile.DpiScale * contentScale)
        ' For example, DPI 1.5 with chrome scale 1.0 gives 12 px, and in collapsed mode the 0.66
        ' cap gives 7.92 px.
        Dim padding = 8.0F * resolvedProfile.DpiScale * chromeScale
        Return New DRAVOLIOListBoxLayoutPlan(resolvedProfile, rowHeight, padding)
    End Function

    Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return 1.0F
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function
End Class
End Namespace
