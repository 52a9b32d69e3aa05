' Computes the tree view's sizes from a responsive profile: row height and top and bottom padding
' in pixels, and the node icon size in DIPs. Create either resolves a profile from the theme and
' available bounds or takes one directly. It clamps the profile's content and gap scales and
' applies them to the requested sizes. Collapsed mode shrinks both scales further and removes
' vertical padding, and the private constructor stores the results with a final floor on each.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOTreeViewLayoutPlan

    ''' <summary>
    ''' One threshold set, passed to the resolver both for theme-based profiles and for the fallback
    ''' profile.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(300.0F, 240.0F, 230.0F, 170.0F, 160.0F, 96.0F, 96.0F, 48.0F)

    Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile, ByVal rowHeightPx As Single, ByVal topPaddingPx As Single, ByVal bottomPaddingPx As Single, ByVal nodeIconSizeDip As Single)
        ' A Nothing profile is replaced by one resolved from an empty context and size with the
        ' default size intent, so Dpi and mode are always set.
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        _ResponsiveProfile = resolvedProfile
        _Dpi = resolvedProfile.DpiScale
        ' Keeps row height at least one pixel and padding and icon size non-negative, whatever
        ' values the caller passes.
        _RowHeightPx = Math.Max(1.0F, rowHeightPx)
        _TopPaddingPx = Math.Max(0.0F, topPaddingPx)
        _BottomPaddingPx = Math.Max(0.0F, bottomPaddingPx)
        _NodeIconSizeDip = Math.Max(0.0F, nodeIconSizeDip)
        _IsCollapsed = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
    End Sub

    Friend ReadOnly Property ResponsiveProfile() As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi() As Single
    Friend ReadOnly Property RowHeightPx() As Single
    Friend ReadOnly Property TopPaddingPx() As Single
    Friend ReadOnly Property BottomPaddingPx() As Single
    Friend ReadOnly Property NodeIconSizeDip() As Single
    Friend ReadOnly Property IsCollapsed() As Boolean

    Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext, ByVal availableBoundsPx As SKRect, ByVal sizeIntent As DRAVOLIOSize, ByVal rowHeightDip As Single, ByVal nodeIconSizeDip As Single, ByVal iconSizeMode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeViewLayoutPlan
        Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds), rowHeightDip, nodeIconSizeDip, iconSizeMode)
    End Function

    Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile, ByVal rowHeightDip As Single, ByVal nodeIconSizeDip As Single, ByVal iconSizeMode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeViewLayoutPlan
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ' Scales outside their range are pinned to its ends, while NaN, infinite or non-positive
        ' scales become 1.
        Dim contentScale As Single = ClampScale(resolvedProfile.ContentScale, 0.62F, 1.28F)
        Dim gapScale As Single = ClampScale(resolvedProfile.GapScale, 0.55F, 1.2F)
        ' Collapsed mode lowers the caps further, to 0.68 for content and 0.6 for gaps.
        If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            contentScale = Math.Min(contentScale, 0.68F)
            gapScale = Math.Min(gapScale, 0.6F)
        End If

        ' With rowHeightDip 32, DpiScale 1.5 and content scale 0.9, the height is max(42, 32 × 1.5
        ' × 0.9 = 43.2) = 43.2 px. A request of 20, or NaN, first becomes 28.
        Dim rowHeightLogical As Single = Math.Max(28.0F, SanitizeLength(rowHeightDip))
        Dim rowHeightPx As Single = Math.Max(28.0F * resolvedProfile.DpiScale, rowHeightLogical * resolvedProfile.DpiScale * contentScale)
        ' Padding is 5 DIPs times DPI and gap scale; at DpiScale 2 and the lowest gap scale of
        ' 0.55 that is 5.5 px.
        Dim topPaddingPx As Single = 5.0F * resolvedProfile.DpiScale * gapScale
        Dim bottomPaddingPx As Single = 5.0F * resolvedProfile.DpiScale * gapScale
        ' The icon size is clamped for the size mode first, then shrunk by the content scale, and
        ' stays in DIPs.
        Dim iconSizeDip As Single = CollectionTokens.ClampIconSizeDip(nodeIconSizeDip, iconSizeMode) * contentScale
        If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            topPaddingPx = 0.0F
            bottomPaddingPx = 0.0F
        End If

        Return New DRAVOLIOTreeViewLayoutPlan(resolvedProfile, rowHeightPx, topPaddingPx, bottomPaddingPx, iconSizeDip)
    End Function

    ''' <summary>
    ''' Negative, NaN and infinite lengths become 0, which the 28 minimum in Create then raises.
    ''' </summary>
    Private Shared Function SanitizeLength(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function

    Private Shared Function ClampScale(ByVal value As Single, ByVal minValue As Single, ByVal maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        If value < minValue Then
            Return minValue
        End If

        If value > maxValue Then
            Return maxValue
        End If

        Return value
    End Function

End Class
End Namespace
