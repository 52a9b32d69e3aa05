' Derives the device-independent and pixel measurements for an applied-filters bar from a
' responsive layout profile. Callers get a plan only through the shared factories. One resolves
' the profile from a theme context and bounds, the other from a measure context with fallback
' sizes. Both pass through Create(profile), which tightens the scales in Collapsed mode before the
' private constructor clamps them and computes every metric once. The plan is immutable, and its
' layout mode also decides how many chip rows show and whether the footer and the saved-view pill
' are hidden.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
    Friend NotInheritable Class DRAVOLIOAppliedFiltersBarLayoutPlan
        ''' <summary>
        ''' Every factory path and the null-profile fallback use these same thresholds. Its first
        ''' two values match the 720 and 196 used as measuring fallbacks and as preferred-size
        ''' bases.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(720F, 196F, 520F, 150F, 360F, 112F, 180F, 54F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        ''' <summary>
        ''' Dip properties are device-independent and do not include Dpi.
        ''' </summary>
        Friend ReadOnly Property PaddingDip As Single
        Friend ReadOnly Property PreferredWidthDip As Single
        Friend ReadOnly Property PreferredHeightDip As Single
        Friend ReadOnly Property MinWidthDip As Single
        Friend ReadOnly Property MinHeightDip As Single
        Friend ReadOnly Property MaxWidthDip As Single
        ''' <summary>
        ''' Px properties are device pixels: a base value times Dpi and a clamped scale, mostly with
        ''' a DPI-scaled floor.
        ''' </summary>
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property ChipHeightPx As Single
        Friend ReadOnly Property ChipGapPx As Single
        Friend ReadOnly Property ChipRadiusPx As Single
        Friend ReadOnly Property ChipCloseBoxPx As Single
        Friend ReadOnly Property ChipCloseGapPx As Single
        Friend ReadOnly Property ChipTextInsetPx As Single
        Friend ReadOnly Property SavedViewPillWidthPx As Single
        Friend ReadOnly Property SavedViewPillHeightPx As Single
        Friend ReadOnly Property SavedViewTextInsetPx As Single
        Friend ReadOnly Property ClearAllWidthPx As Single
        Friend ReadOnly Property ClearAllTextInsetPx As Single
        Friend ReadOnly Property HeaderPillGapPx As Single
        Friend ReadOnly Property CloseGlyphPadPx As Single
        Friend ReadOnly Property CloseGlyphStrokePx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property HideFooter As Boolean
        Friend ReadOnly Property HideSavedViewPill As Boolean

        ''' <summary>
        ''' Sanitizes every input before use. A missing profile becomes the default one resolved
        ''' from empty inputs, and a NaN, infinite or non-positive DPI becomes 1. Chrome and content
        ''' scales are clamped to 0.62–1.28 and gap scale to 0.6–1.22, so a NaN scale acts as 1.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, chromeScale As Single, contentScale As Single, gapScale As Single)
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim dpiScale As Single = SanitizeScale(resolvedProfile.DpiScale, 1F)
            Dim resolvedChromeScale As Single = ClampScale(chromeScale, 0.62F, 1.28F)
            Dim resolvedContentScale As Single = ClampScale(contentScale, 0.62F, 1.28F)
            Dim resolvedGapScale As Single = ClampScale(gapScale, 0.6F, 1.22F)

            _ResponsiveProfile = resolvedProfile
            _Dpi = dpiScale
            ' Example: DPI 1.5, chrome 1.0 and content 0.5. Content clamps to 0.62, the smaller
            ' scale 0.62 is raised to 0.64, and MetricDpi becomes 0.96.
            _MetricDpi = dpiScale * ClampScale(Math.Min(resolvedChromeScale, resolvedContentScale), 0.64F, 1.28F)
            _PaddingDip = Math.Max(6F, 16F * resolvedChromeScale)
            ' Preferred size follows content scale only within a narrower band. At content 0.62,
            ' width uses 0.82 and gives 590.4 DIP, and height uses 0.78 and gives 152.88 DIP.
            _PreferredWidthDip = Math.Max(180F, 720F * Math.Min(Math.Max(resolvedContentScale, 0.82F), 1.12F))
            _PreferredHeightDip = Math.Max(72F, 196F * Math.Min(Math.Max(resolvedContentScale, 0.78F), 1.14F))
            _MinWidthDip = Math.Max(120F, 360F * Math.Min(resolvedContentScale, 1F))
            _MinHeightDip = Math.Max(42F, 138F * Math.Min(resolvedContentScale, 1F))
            ' Reads PreferredWidthDip, so it must stay after that assignment, and it never falls
            ' below the preferred width. At content 1.0 it is 1100 DIP.
            _MaxWidthDip = Math.Max(PreferredWidthDip, 1100F * Math.Min(Math.Max(resolvedContentScale, 0.9F), 1.12F))
            ' Depends on PaddingDip assigned above. Chrome 1.28 at DPI 2 gives 20.48 DIP and 40.96
            ' px.
            _PaddingPx = PaddingDip * dpiScale
            ' Most pixel metrics take the larger of a DPI-scaled floor and a DPI-and-scale
            ' product. At the lowest chrome scale, 0.62, the header is 24.8 px per DPI unit, which
            ' is above its floor of 20.
            _HeaderHeightPx = Math.Max(20F * dpiScale, 40F * dpiScale * resolvedChromeScale)
            _FooterHeightPx = Math.Max(0F, 24F * dpiScale * resolvedChromeScale)
            _HeaderGapPx = Math.Max(2F * dpiScale, 8F * dpiScale * resolvedGapScale)
            _FooterGapPx = Math.Max(2F * dpiScale, 6F * dpiScale * resolvedGapScale)
            _ChipHeightPx = Math.Max(18F * dpiScale, 32F * dpiScale * resolvedContentScale)
            _ChipGapPx = Math.Max(2F * dpiScale, 8F * dpiScale * resolvedGapScale)
            ' The radius floor here and the stroke floor below are a flat 1 pixel, not multiplied
            ' by DPI.
            _ChipRadiusPx = Math.Max(1F, 14F * dpiScale * resolvedChromeScale)
            _ChipCloseBoxPx = Math.Max(12F * dpiScale, 18F * dpiScale * resolvedChromeScale)
            _ChipCloseGapPx = Math.Max(2F * dpiScale, 6F * dpiScale * resolvedGapScale)
            _ChipTextInsetPx = Math.Max(6F * dpiScale, 12F * dpiScale * resolvedChromeScale)
            ' The pill width and the clear-all width have no floor. With content clamped at 0.62,
            ' they bottom out at 111.6 and 48.36 times the DPI.
            _SavedViewPillWidthPx = 180F * dpiScale * resolvedContentScale
            _SavedViewPillHeightPx = Math.Max(18F * dpiScale, 28F * dpiScale * resolvedChromeScale)
            _SavedViewTextInsetPx = Math.Max(6F * dpiScale, 12F * dpiScale * resolvedChromeScale)
            _ClearAllWidthPx = 78F * dpiScale * resolvedContentScale
            _ClearAllTextInsetPx = Math.Max(4F * dpiScale, 8F * dpiScale * resolvedChromeScale)
            _HeaderPillGapPx = Math.Max(3F * dpiScale, 8F * dpiScale * resolvedGapScale)
            _CloseGlyphPadPx = Math.Max(3F * dpiScale, 5.5F * dpiScale * resolvedChromeScale)
            _CloseGlyphStrokePx = Math.Max(1F, 1.25F * dpiScale * resolvedChromeScale)

            ' Full, Dense and Compact allow two chip rows and Minimal allows one. Collapsed or any
            ' other mode gets zero.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full, DRAVOLIOResponsiveLayoutMode.Dense
                    _MaxVisibleRows = 2
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    _MaxVisibleRows = 2
                Case DRAVOLIOResponsiveLayoutMode.Minimal
                    _MaxVisibleRows = 1
                Case Else
                    _MaxVisibleRows = 0
            End Select

            ' The footer hides in any mode the profile reports as minimal or smaller, while the
            ' saved-view pill hides only in Collapsed.
            _HideFooter = resolvedProfile.IsMinimalOrSmaller
            _HideSavedViewPill = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        ''' <summary>
        ''' Resolves the profile from the theme context and the available bounds with this bar's
        ''' thresholds, then builds through the profile overload.
        ''' </summary>
        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, availableBoundsPx As SkiaSharp.SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOAppliedFiltersBarLayoutPlan
            Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Used for measuring. The context is normalized first, and a NaN, infinite, zero or
        ''' negative available width or height is replaced by 720 or 196 before the profile is
        ''' resolved.
        ''' </summary>
        Friend Shared Function CreateForMeasure(context As DRAVOLIOSizeContext, sizeIntent As DRAVOLIOSize) As DRAVOLIOAppliedFiltersBarLayoutPlan
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim width As Single = ResolveFinite(normalizedContext.AvailableSize.Width, 720F)
            Dim height As Single = ResolveFinite(normalizedContext.AvailableSize.Height, 196F)
            Return Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(normalizedContext.IntegrationContext, New SkiaSharp.SKSize(width, height), sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' A null profile is replaced by the default one resolved from empty inputs. In Collapsed
        ''' mode, scales of 1.0 are capped to 0.66 for chrome, 0.72 for content and 0.62 for gap,
        ''' and the constructor's lower clamps still apply afterwards.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOAppliedFiltersBarLayoutPlan
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim chromeScale As Single = resolvedProfile.ChromeScale
            Dim contentScale As Single = resolvedProfile.ContentScale
            Dim gapScale As Single = resolvedProfile.GapScale
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.66F)
                contentScale = Math.Min(contentScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.62F)
            End If
            Return New DRAVOLIOAppliedFiltersBarLayoutPlan(resolvedProfile, chromeScale, contentScale, gapScale)
        End Function

        ''' <summary>
        ''' Treats NaN, infinity and values at or below zero as absent; SanitizeScale applies the
        ''' same test.
        ''' </summary>
        Private Shared Function ResolveFinite(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F, fallback, value)
        End Function

        Private Shared Function SanitizeScale(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F, fallback, value)
        End Function

        ''' <summary>
        ''' Sanitizes before clamping, so an invalid value becomes 1 and then lands in range. For
        ''' example, 1.5 clamped to 0.62–1.28 yields 1.28.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            Return Math.Max(minValue, Math.Min(maxValue, SanitizeScale(value, 1F)))
        End Function
    End Class
End Namespace
