' Converts a responsive layout profile into a fixed set of expander metrics, including header
' size, glyph slot and stroke, content padding and separator geometry. Three profile scales are
' clamped first, and each metric is then a base DIP value times those scales. The fields ending in
' Px are also multiplied by the DPI scale, while the fields ending in Dip are not. Create resolves
' the profile from a theme context and pixel bounds, CreateForLogical from a logical size with no
' theme, and both share the same thresholds.
Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Controls

    Friend NotInheritable Class DRAVOLIOExpanderLayoutPlan

        ''' <summary>
        ''' The same threshold instance goes to every resolver call, including the fallback for a
        ''' null profile, so all paths classify sizes alike.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(320.0!, 180.0!, 240.0!, 130.0!, 160.0!, 78.0!, 84.0!, 36.0!)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderHeightDip As Single
        Friend ReadOnly Property HeaderPaddingLeftPx As Single
        Friend ReadOnly Property HeaderPaddingRightPx As Single
        Friend ReadOnly Property GlyphSlotPx As Single
        Friend ReadOnly Property GlyphTextGapPx As Single
        Friend ReadOnly Property GlyphSizePx As Single
        Friend ReadOnly Property GlyphStrokePx As Single
        Friend ReadOnly Property PaddingLeftDip As Single
        Friend ReadOnly Property PaddingTopDip As Single
        Friend ReadOnly Property PaddingRightDip As Single
        Friend ReadOnly Property PaddingBottomDip As Single
        Friend ReadOnly Property SeparatorInsetPx As Single
        Friend ReadOnly Property SeparatorStrokePx As Single

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A null profile falls back to one resolved from an empty context and empty size at
            ' DRAVOLIOSize.Default, so the constructor always has a profile to read.
            Dim actualProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))
            ' Clamp bounds each scale, and a NaN, infinite or non-positive scale becomes 1.0, not
            ' the minimum.
            Dim chromeScale As Single = Clamp(actualProfile.ChromeScale, 0.64!, 1.26!)
            Dim gapScale As Single = Clamp(actualProfile.GapScale, 0.5!, 1.18!)
            Dim contentScale As Single = Clamp(actualProfile.ContentScale, 0.64!, 1.22!)

            _ResponsiveProfile = actualProfile
            _Dpi = actualProfile.DpiScale
            ' At the lowest chrome scale of 0.64 the header is 26.88 DIP, and at DPI scale 2 with
            ' chrome scale 1 HeaderHeightPx is 84.
            _HeaderHeightDip = 42.0! * chromeScale
            _HeaderHeightPx = System.Math.Max(22.0! * actualProfile.DpiScale, HeaderHeightDip * actualProfile.DpiScale)
            _HeaderPaddingLeftPx = 14.0! * actualProfile.DpiScale * chromeScale
            _HeaderPaddingRightPx = 14.0! * actualProfile.DpiScale * chromeScale
            _GlyphSlotPx = 20.0! * actualProfile.DpiScale * contentScale
            _GlyphTextGapPx = 8.0! * actualProfile.DpiScale * gapScale
            _GlyphSizePx = System.Math.Max(6.0! * actualProfile.DpiScale, 10.0! * actualProfile.DpiScale * contentScale)
            ' Stroke never falls below one physical pixel. At DPI scale 0.5 and chrome scale 1,
            ' 0.825 rises to 1.
            _GlyphStrokePx = System.Math.Max(1.0!, 1.65! * actualProfile.DpiScale * chromeScale)
            ' The padding values are left in DIP, so whoever uses them must apply the DPI scale.
            _PaddingLeftDip = 16.0! * chromeScale
            _PaddingTopDip = 12.0! * chromeScale
            _PaddingRightDip = 16.0! * chromeScale
            _PaddingBottomDip = 16.0! * chromeScale
            ' The separator inset follows the gap scale, not the chrome scale. At DPI scale 1 and
            ' gap scale 0.5 it is 6 px.
            _SeparatorInsetPx = 12.0! * actualProfile.DpiScale * gapScale
            _SeparatorStrokePx = System.Math.Max(1.0!, 1.0! * actualProfile.DpiScale * chromeScale)
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOExpanderLayoutPlan
            Return New DRAVOLIOExpanderLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' The size context has no theme and no text measurer and uses scale 1.0 with the current
        ''' runtime size profile, so the result depends only on the logical size and the size
        ''' intent.
        ''' </summary>
        Friend Shared Function CreateForLogical(availableSizeDip As SKSize, sizeIntent As DRAVOLIOSize) As DRAVOLIOExpanderLayoutPlan
            Dim sizeContext As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(
                DirectCast(Nothing, DRAVOLIOThemeContext),
                DRAVOLIORuntimeSizeProfileService.Current,
                1.0!,
                DirectCast(Nothing, IMASTextMeasureContract))
            Return New DRAVOLIOExpanderLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                sizeContext,
                availableSizeDip,
                sizeIntent,
                Thresholds))
        End Function

        ''' <summary>
        ''' Examples: 0 or NaN gives 1.0, 0.3 with a minimum of 0.64 gives 0.64, and 2.0 with a
        ''' maximum of 1.26 gives 1.26.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0! Then Return 1.0!
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class

End Namespace
