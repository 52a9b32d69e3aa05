' Computes the size, spacing, radius and stroke metrics a tag input uses for layout, derived from
' a responsive layout profile. Both Create overloads and CreateForMeasure end in Create(profile),
' which turns the profile's chrome, content and gap scales into device-independent lengths and
' passes them to the private constructor. The constructor checks every length again, keeps each
' maximum at or above its minimum, and converts each length to pixels through the profile's scale
' helpers multiplied by a checked DPI. A plan cannot change after it is built.
' ResolveContentBounds uses its pixel padding to take the inner area out of a control rectangle.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOTagInputLayoutPlan
        Inherits Object

        ''' <summary>
        ''' Shared breakpoints passed to every resolver call in this class, so plans built from a
        ''' theme, from a measure pass or from the default for a missing profile all classify sizes
        ''' against the same thresholds.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(
                420.0F,
                76.0F,
                320.0F,
                60.0F,
                220.0F,
                44.0F,
                112.0F,
                26.0F)

        ''' <summary>
        ''' Never Nothing after construction, because a missing profile is replaced by one resolved
        ''' from an empty size.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property IsCollapsed As Boolean
        Friend ReadOnly Property HideCapacityHint As Boolean
        Friend ReadOnly Property MinWidthDip As Single
        Friend ReadOnly Property PreferredMinWidthDip As Single
        Friend ReadOnly Property PreferredMaxWidthDip As Single
        Friend ReadOnly Property MinHeightDip As Single
        Friend ReadOnly Property MaxMeasuredHeightDip As Single
        Friend ReadOnly Property PaddingHorizontalDip As Single
        Friend ReadOnly Property PaddingVerticalDip As Single
        Friend ReadOnly Property TagGapDip As Single
        Friend ReadOnly Property RowGapDip As Single
        Friend ReadOnly Property TagMinWidthDip As Single
        Friend ReadOnly Property TagTextMaxWidthDip As Single
        Friend ReadOnly Property TagHeightDip As Single
        Friend ReadOnly Property TagPaddingHorizontalDip As Single
        Friend ReadOnly Property TagRemoveWidthDip As Single
        Friend ReadOnly Property TagRemoveGapDip As Single
        ''' <summary>
        ''' Each pixel value below is the matching Dip length passed through the profile's chrome,
        ''' gap or content scaler and multiplied by Dpi, fixed at construction.
        ''' </summary>
        Friend ReadOnly Property PaddingHorizontalPx As Single
        Friend ReadOnly Property PaddingVerticalPx As Single
        Friend ReadOnly Property TagGapPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property TagMinWidthPx As Single
        Friend ReadOnly Property TagTextMaxWidthPx As Single
        Friend ReadOnly Property TagTotalMaxWidthPx As Single
        Friend ReadOnly Property TagHeightPx As Single
        Friend ReadOnly Property TagPaddingHorizontalPx As Single
        Friend ReadOnly Property TagRemoveWidthPx As Single
        Friend ReadOnly Property TagRemoveGapPx As Single
        Friend ReadOnly Property RadiusPx As Single
        Friend ReadOnly Property TagRadiusPx As Single
        Friend ReadOnly Property FocusStrokePx As Single

        ''' <summary>
        ''' Negative, NaN or infinite length arguments fall back to the default written beside each
        ''' one, while zero is kept. The final flag is ORed with the profile's minimal state, so a
        ''' caller can hide the capacity hint but cannot make it visible on a minimal or smaller
        ''' profile.
        ''' </summary>
        Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                        ByVal minWidthDip As Single,
                        ByVal preferredMinWidthDip As Single,
                        ByVal preferredMaxWidthDip As Single,
                        ByVal minHeightDip As Single,
                        ByVal maxMeasuredHeightDip As Single,
                        ByVal paddingHorizontalDip As Single,
                        ByVal paddingVerticalDip As Single,
                        ByVal tagGapDip As Single,
                        ByVal rowGapDip As Single,
                        ByVal tagMinWidthDip As Single,
                        ByVal tagTextMaxWidthDip As Single,
                        ByVal tagHeightDip As Single,
                        ByVal tagPaddingHorizontalDip As Single,
                        ByVal tagRemoveWidthDip As Single,
                        ByVal tagRemoveGapDip As Single,
                        ByVal hideCapacityHint As Boolean)

            ' Replacing Nothing with a profile resolved from an empty integration context and
            ' empty size lets every later line use activeProfile without a null check.
            Dim activeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' A zero, negative or non-finite DPI scale becomes 1, so no pixel value below is built
            ' from an unusable multiplier.
            Dim safeDpi As Single = SanitizeScale(activeProfile.DpiScale, 1.0F)

            Me.ResponsiveProfile = activeProfile
            Me.Dpi = safeDpi
            ' Folds the smaller of chrome and content scale, clamped to 0.64–1.32, into the DPI;
            ' for example, Dpi 1.5 with chrome 1.1 and content 0.9 gives 1.5 × 0.9 = 1.35.
            Me.MetricDpi = safeDpi * ClampScale(Math.Min(activeProfile.ChromeScale, activeProfile.ContentScale), 0.64F, 1.32F)
            Me.IsCollapsed = activeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            Me.HideCapacityHint = hideCapacityHint OrElse activeProfile.IsMinimalOrSmaller
            Me.MinWidthDip = SanitizeLength(minWidthDip, 240.0F)
            ' Flooring each maximum at its minimum keeps MinWidthDip ≤ PreferredMinWidthDip ≤
            ' PreferredMaxWidthDip even when arguments arrive out of order; min 300 with preferred
            ' min 200 yields 300 for both.
            Me.PreferredMinWidthDip = Math.Max(Me.MinWidthDip, SanitizeLength(preferredMinWidthDip, 360.0F))
            Me.PreferredMaxWidthDip = Math.Max(Me.PreferredMinWidthDip, SanitizeLength(preferredMaxWidthDip, 720.0F))
            Me.MinHeightDip = SanitizeLength(minHeightDip, 42.0F)
            Me.MaxMeasuredHeightDip = Math.Max(Me.MinHeightDip, SanitizeLength(maxMeasuredHeightDip, 112.0F))
            Me.PaddingHorizontalDip = SanitizeLength(paddingHorizontalDip, 10.0F)
            Me.PaddingVerticalDip = SanitizeLength(paddingVerticalDip, 7.0F)
            Me.TagGapDip = SanitizeLength(tagGapDip, 6.0F)
            Me.RowGapDip = SanitizeLength(rowGapDip, 6.0F)
            Me.TagMinWidthDip = SanitizeLength(tagMinWidthDip, 34.0F)
            Me.TagTextMaxWidthDip = Math.Max(Me.TagMinWidthDip, SanitizeLength(tagTextMaxWidthDip, 180.0F))
            Me.TagHeightDip = SanitizeLength(tagHeightDip, 28.0F)
            Me.TagPaddingHorizontalDip = SanitizeLength(tagPaddingHorizontalDip, 11.0F)
            Me.TagRemoveWidthDip = SanitizeLength(tagRemoveWidthDip, 18.0F)
            Me.TagRemoveGapDip = SanitizeLength(tagRemoveGapDip, 5.0F)

            Me.PaddingHorizontalPx = activeProfile.ScaleChromeDip(Me.PaddingHorizontalDip) * safeDpi
            Me.PaddingVerticalPx = activeProfile.ScaleChromeDip(Me.PaddingVerticalDip) * safeDpi
            Me.TagGapPx = activeProfile.ScaleGapDip(Me.TagGapDip) * safeDpi
            Me.RowGapPx = activeProfile.ScaleGapDip(Me.RowGapDip) * safeDpi
            Me.TagMinWidthPx = activeProfile.ScaleContentDip(Me.TagMinWidthDip) * safeDpi
            Me.TagTextMaxWidthPx = activeProfile.ScaleContentDip(Me.TagTextMaxWidthDip) * safeDpi
            ' Tag height is floored at one pixel, as are the radii and focus stroke below, while
            ' padding and gaps may still reach zero.
            Me.TagHeightPx = Math.Max(1.0F, activeProfile.ScaleContentDip(Me.TagHeightDip) * safeDpi)
            Me.TagPaddingHorizontalPx = activeProfile.ScaleChromeDip(Me.TagPaddingHorizontalDip) * safeDpi
            Me.TagRemoveWidthPx = activeProfile.ScaleChromeDip(Me.TagRemoveWidthDip) * safeDpi
            Me.TagRemoveGapPx = activeProfile.ScaleGapDip(Me.TagRemoveGapDip) * safeDpi
            ' Widest a tag can be: text cap, padding on both sides, the remove gap and the remove
            ' button width. With scalers that leave lengths unchanged and Dpi 1, the defaults give
            ' 180 + 22 + 5 + 18 = 225. It never drops below TagMinWidthPx.
            Me.TagTotalMaxWidthPx = Math.Max(Me.TagMinWidthPx,
                                             Me.TagTextMaxWidthPx +
                                             Me.TagPaddingHorizontalPx * 2.0F +
                                             Me.TagRemoveGapPx +
                                             Me.TagRemoveWidthPx)
            ' Radii and stroke use fixed Dip constants instead of constructor arguments, so only
            ' the profile's chrome scale and the DPI change them.
            Me.RadiusPx = Math.Max(1.0F, activeProfile.ScaleChromeDip(13.0F) * safeDpi)
            Me.TagRadiusPx = Math.Max(1.0F, activeProfile.ScaleChromeDip(12.0F) * safeDpi)
            Me.FocusStrokePx = Math.Max(1.0F, activeProfile.ScaleChromeDip(1.6F) * safeDpi)
        End Sub

        ''' <summary>
        ''' Resolves the profile from the theme context and pixel bounds, then takes the shared
        ''' Create(profile) path.
        ''' </summary>
        Friend Shared Function Create(ByVal ctx As DRAVOLIOThemeContext,
                                      ByVal availableBoundsPx As SKRect,
                                      ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTagInputLayoutPlan

            Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx,
                                                                availableBoundsPx,
                                                                sizeIntent,
                                                                Thresholds))
        End Function

        ''' <summary>
        ''' Normalizes the context first, then replaces the available size with usable values before
        ''' it resolves the profile. maxWidthDip is used only when the available width is non-finite
        ''' or not positive, and height falls back to 112.
        ''' </summary>
        Friend Shared Function CreateForMeasure(ByVal context As DRAVOLIOSizeContext,
                                                ByVal maxWidthDip As Single,
                                                ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTagInputLayoutPlan

            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Both branches are floored at 240, so an infinite available width with maxWidthDip
            ' 180 still gives 240.
            Dim widthPx As Single = ResolveFiniteWidth(safeContext.AvailableSize.Width, maxWidthDip)
            Dim heightPx As Single = ResolveFiniteHeight(safeContext.AvailableSize.Height, 112.0F)

            Return Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(safeContext.IntegrationContext,
                                                                      New SKSize(widthPx, heightPx),
                                                                      sizeIntent,
                                                                      Thresholds))
        End Function

        ''' <summary>
        ''' Each scale is clamped to a fixed band, so an extreme profile cannot shrink or grow the
        ''' control without limit.
        ''' </summary>
        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTagInputLayoutPlan
            Dim activeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim chromeScale As Single = ClampScale(activeProfile.ChromeScale, 0.62F, 1.28F)
            Dim contentScale As Single = ClampScale(activeProfile.ContentScale, 0.62F, 1.28F)
            Dim gapScale As Single = ClampScale(activeProfile.GapScale, 0.6F, 1.22F)

            ' Collapsed mode caps the scales further. With all three at 1, tag height becomes
            ' max(16, 28 × 0.72) = 20.16, vertical padding max(3, 7 × 0.66) = 4.62, and minimum
            ' height max(24, 2 × 4.62 + 20.16) = 29.4.
            If activeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.66F)
                contentScale = Math.Min(contentScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.62F)
            End If

            ' Each length is its design value times the matching scale, held above a fixed floor
            ' so spacing stays usable at small scales.
            Dim paddingHorizontalDip As Single = Math.Max(4.0F, 10.0F * chromeScale)
            Dim paddingVerticalDip As Single = Math.Max(3.0F, 7.0F * chromeScale)
            Dim tagHeightDip As Single = Math.Max(16.0F, 28.0F * contentScale)
            Dim tagGapDip As Single = Math.Max(2.0F, 6.0F * gapScale)
            Dim rowGapDip As Single = Math.Max(2.0F, 6.0F * gapScale)
            Dim tagPaddingHorizontalDip As Single = Math.Max(5.0F, 11.0F * chromeScale)
            Dim tagRemoveWidthDip As Single = Math.Max(12.0F, 18.0F * chromeScale)
            Dim tagRemoveGapDip As Single = Math.Max(2.0F, 5.0F * gapScale)
            ' Minimum height fits one tag row plus top and bottom padding; at scale 1 that is 7 ×
            ' 2 + 28 = 42.
            Dim minHeightDip As Single = Math.Max(24.0F, paddingVerticalDip * 2.0F + tagHeightDip)
            Dim maxMeasuredHeightDip As Single = Math.Max(minHeightDip, 112.0F * contentScale)
            ' Minimum widths stop growing once content scale passes 1. The preferred maximum's
            ' factor is held to 0.82–1.12, so at contentScale 0.72 it gives 720 × 0.82 = 590.4
            ' against a preferred minimum of 360 × 0.72 = 259.2.
            Dim minWidthDip As Single = Math.Max(72.0F, 240.0F * Math.Min(contentScale, 1.0F))
            Dim preferredMinWidthDip As Single = Math.Max(minWidthDip, 360.0F * Math.Min(contentScale, 1.0F))
            Dim preferredMaxWidthDip As Single = Math.Max(preferredMinWidthDip, 720.0F * Math.Min(Math.Max(contentScale, 0.82F), 1.12F))
            Dim tagMinWidthDip As Single = Math.Max(24.0F, 34.0F * contentScale)
            Dim tagTextMaxWidthDip As Single = Math.Max(tagMinWidthDip, 180.0F * contentScale)

            Return New DRAVOLIOTagInputLayoutPlan(
                activeProfile,
                minWidthDip,
                preferredMinWidthDip,
                preferredMaxWidthDip,
                minHeightDip,
                maxMeasuredHeightDip,
                paddingHorizontalDip,
                paddingVerticalDip,
                rowGapDip,
                tagGapDip,
                tagMinWidthDip,
                tagTextMaxWidthDip,
                tagHeightDip,
                tagPaddingHorizontalDip,
                tagRemoveWidthDip,
                tagRemoveGapDip,
                activeProfile.IsMinimalOrSmaller)
        End Function

        ''' <summary>
        ''' Insets a control rectangle by the pixel padding on every side; (0, 0, 100, 30) with
        ''' padding 10 and 7 gives (10, 7, 90, 23). Returns SKRect.Empty for rectangles at most 1
        ''' pixel wide or tall, and when the padding would cross over, as with width 18 and padding
        ''' 10.
        ''' </summary>
        Friend Function ResolveContentBounds(ByVal bounds As SKRect) As SKRect
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim left As Single = bounds.Left + PaddingHorizontalPx
            Dim top As Single = bounds.Top + PaddingVerticalPx
            Dim right As Single = bounds.Right - PaddingHorizontalPx
            Dim bottom As Single = bounds.Bottom - PaddingVerticalPx
            If right <= left OrElse bottom <= top Then
                Return SKRect.Empty
            End If

            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' NaN, infinity, zero or negative values take the fallback, and the result is then floored
        ''' at 240.
        ''' </summary>
        Private Shared Function ResolveFiniteWidth(ByVal value As Single,
                                                   ByVal fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return Math.Max(240.0F, fallback)
            End If

            Return Math.Max(240.0F, value)
        End Function

        ''' <summary>
        ''' Same as the width helper, except the floor is 42.
        ''' </summary>
        Private Shared Function ResolveFiniteHeight(ByVal value As Single,
                                                    ByVal fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return Math.Max(42.0F, fallback)
            End If

            Return Math.Max(42.0F, value)
        End Function

        ''' <summary>
        ''' A length of exactly zero is kept, unlike SanitizeScale; only negative and non-finite
        ''' values take the fallback.
        ''' </summary>
        Private Shared Function SanitizeLength(ByVal value As Single,
                                               ByVal fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return fallback
            End If

            Return value
        End Function

        Private Shared Function SanitizeScale(ByVal value As Single,
                                              ByVal fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return fallback
            End If

            Return value
        End Function

        ''' <summary>
        ''' An invalid scale first becomes 1 and is then clamped, so NaN with the band 0.62–1.28
        ''' returns 1 while 1.5 returns 1.28.
        ''' </summary>
        Private Shared Function ClampScale(ByVal value As Single,
                                           ByVal minValue As Single,
                                           ByVal maxValue As Single) As Single

            Dim safeValue As Single = SanitizeScale(value, 1.0F)
            If safeValue < minValue Then
                Return minValue
            End If

            If safeValue > maxValue Then
                Return maxValue
            End If

            Return safeValue
        End Function

    End Class

End Namespace
