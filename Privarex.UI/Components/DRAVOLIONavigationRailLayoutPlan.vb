' Turns a responsive layout profile into pixel sizes and visibility switches for a navigation
' rail. Create is the only way to build a plan. It derives chrome, gap and content scale factors
' from the profile's DPI, chooses icon-only, expanded or dense treatment from the available width
' and mode, and passes raw sizes to the private constructor. The constructor clamps those sizes
' and stores them in read-only properties, so a plan never changes once built. A missing profile
' is replaced, in both places, by one resolved from an empty context and size using the shared
' Thresholds.
Option Strict On
Option Explicit On

Imports Privarex.UI.Layout

Namespace Components
    Friend NotInheritable Class DRAVOLIONavigationRailLayoutPlan
        ''' <summary>
        ''' Breakpoint set handed to the resolver whenever a fallback profile has to be synthesized;
        ''' it is shared by every plan, so changing it shifts the fallback for all callers.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(276, 560, 210, 420, 120, 260, 72, 150)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, paddingPx As Single, headerHeightPx As Single, footerHeightPx As Single, itemHeightPx As Single, itemGapPx As Single, itemRadiusPx As Single, itemPaddingPx As Single, glyphBoxSizePx As Single, glyphRadiusPx As Single, badgeMinWidthPx As Single, badgeHeightPx As Single, badgeRadiusPx As Single, selectedRailWidthPx As Single, maxVisibleItems As Integer, showHeader As Boolean, showFooter As Boolean, showLabels As Boolean, showBadges As Boolean, showBoundaryText As Boolean)
            ' Repeats Create's null fallback so the stored ResponsiveProfile is never Nothing.
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _ResponsiveProfile = safeProfile
            _Mode = safeProfile.Mode
            ' A zero, negative or non-finite DpiScale first becomes 1, and the result is then
            ' floored at 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1))
            _PaddingPx = PositiveOrZero(paddingPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            ' Item height and glyph box get hard minimums of 28 and 20 px, while the other sizes
            ' only lose negative or non-finite values.
            _ItemHeightPx = Math.Max(28, PositiveOrDefault(itemHeightPx, 28))
            _ItemGapPx = PositiveOrZero(itemGapPx)
            _ItemRadiusPx = PositiveOrZero(itemRadiusPx)
            _ItemPaddingPx = PositiveOrZero(itemPaddingPx)
            ' Example: at the lowest scale of 0.64 the glyph box is 30 × 0.64 = 19.2, which is
            ' raised here to 20.
            _GlyphBoxSizePx = Math.Max(20, PositiveOrDefault(glyphBoxSizePx, 20))
            _GlyphRadiusPx = PositiveOrZero(glyphRadiusPx)
            _BadgeMinWidthPx = PositiveOrZero(badgeMinWidthPx)
            _BadgeHeightPx = PositiveOrZero(badgeHeightPx)
            _BadgeRadiusPx = PositiveOrZero(badgeRadiusPx)
            _SelectedRailWidthPx = PositiveOrZero(selectedRailWidthPx)
            ' At least one item is always visible, even if zero or less is passed.
            _MaxVisibleItems = Math.Max(1, maxVisibleItems)
            _ShowHeader = showHeader
            _ShowFooter = showFooter
            _ShowLabels = showLabels
            _ShowBadges = showBadges
            _ShowBoundaryText = showBoundaryText
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property ItemHeightPx As Single
        Friend ReadOnly Property ItemGapPx As Single
        Friend ReadOnly Property ItemRadiusPx As Single
        Friend ReadOnly Property ItemPaddingPx As Single
        Friend ReadOnly Property GlyphBoxSizePx As Single
        Friend ReadOnly Property GlyphRadiusPx As Single
        Friend ReadOnly Property BadgeMinWidthPx As Single
        Friend ReadOnly Property BadgeHeightPx As Single
        Friend ReadOnly Property BadgeRadiusPx As Single
        Friend ReadOnly Property SelectedRailWidthPx As Single
        Friend ReadOnly Property MaxVisibleItems As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowLabels As Boolean
        Friend ReadOnly Property ShowBadges As Boolean
        Friend ReadOnly Property ShowBoundaryText As Boolean

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile, isExplicitCompact As Boolean) As DRAVOLIONavigationRailLayoutPlan
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' Each scale multiplies DPI by the profile's chrome, gap or content factor and is
            ' floored at 0.64. For example, DPI 1.5 with ChromeScale 1 gives chromeDpi 1.5, so the
            ' header is 56 × 1.5 = 84 px.
            Dim dpi = Math.Max(0.64F, safeProfile.DpiScale)
            Dim chromeDpi = Math.Max(0.64F, dpi * safeProfile.ChromeScale)
            Dim gapDpi = Math.Max(0.64F, dpi * safeProfile.GapScale)
            Dim contentDpi = Math.Max(0.64F, dpi * safeProfile.ContentScale)
            ' Icon-only overrides every mode: an explicit compact request, a width of 84 DIP or
            ' less, or a compact-or-smaller profile each hide the header, footer, labels and
            ' badges.
            Dim isIconOnly = isExplicitCompact OrElse safeProfile.AvailableSizeDip.Width <= 84.0F OrElse safeProfile.IsCompactOrSmaller
            ' Expanded and dense are not exclusive. In Dense mode both are true, so the header and
            ' footer both show. Collapsed gives the footer only, and Full gives the header and,
            ' further down, the boundary text.
            Dim isExpanded = (Not isIconOnly) AndAlso safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim isDense = (Not isIconOnly) AndAlso (safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense)
            ' Compact-or-smaller profiles cap the list at 7 visible items; all others cap it at 9.
            Dim maxVisibleItems = If(safeProfile.IsCompactOrSmaller, 7, 9)

            Return New DRAVOLIONavigationRailLayoutPlan(
                profile:=safeProfile,
                paddingPx:=14 * gapDpi,
                headerHeightPx:=If(isExpanded, 56 * chromeDpi, 0),
                footerHeightPx:=If(isDense, 30 * chromeDpi, 0),
                itemHeightPx:=46 * contentDpi,
                itemGapPx:=7 * gapDpi,
                itemRadiusPx:=16 * chromeDpi,
                itemPaddingPx:=10 * gapDpi,
                glyphBoxSizePx:=30 * chromeDpi,
                glyphRadiusPx:=12 * chromeDpi,
                badgeMinWidthPx:=26 * chromeDpi,
                badgeHeightPx:=20 * chromeDpi,
                badgeRadiusPx:=10 * chromeDpi,
                selectedRailWidthPx:=3 * chromeDpi,
                maxVisibleItems:=maxVisibleItems,
                showHeader:=isExpanded,
                showFooter:=isDense,
                showLabels:=(Not isIconOnly) AndAlso safeProfile.AvailableSizeDip.Width >= 150.0F,
                showBadges:=(Not isIconOnly) AndAlso safeProfile.AvailableSizeDip.Width >= 190.0F,
                showBoundaryText:=isExpanded AndAlso safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full
            )
        End Function

        ''' <summary>
        ''' Used where a size must stay positive: NaN, infinity, zero and negatives all become the
        ''' fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0, fallback, value)
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, zero passes through here, so optional parts such as a hidden
        ''' header or footer can have zero height.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0, 0, value)
        End Function

    End Class
End Namespace
