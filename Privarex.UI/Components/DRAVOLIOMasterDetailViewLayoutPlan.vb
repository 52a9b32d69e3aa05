' Turns a responsive layout profile into a fixed set of pixel metrics and visibility flags for the
' master-detail view. Create resolves a default profile from Thresholds when none is given and
' derives chrome, gap and content scale factors from the profile's DPI and per-area scales. It
' then switches headers, footers, subtitles, badges and actions on or off by mode, and passes the
' result to the private constructor. The constructor sanitizes every value again: NaN, infinite or
' negative sizes become zero or a floor, and ratios are clamped into range. After construction,
' each size property is finite and non-negative, and the instance does not change.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOMasterDetailViewLayoutPlan

        ''' <summary>
        ''' These shared thresholds are handed to the resolver whenever no profile is supplied, so
        ''' Create and the constructor fall back to the same default profile.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(820F, 520F, 680F, 380F, 470F, 280F, 250F, 180F)

        ''' <summary>
        ''' The constructor is private, so instances are built through Create. Each argument is
        ''' re-validated here instead of being trusted.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        contentInsetPx As Single,
                        headerHeightPx As Single,
                        headerGapPx As Single,
                        footerHeightPx As Single,
                        footerGapPx As Single,
                        paneGapPx As Single,
                        panePaddingPx As Single,
                        paneRadiusPx As Single,
                        detailPaddingPx As Single,
                        detailGapPx As Single,
                        detailLineHeightPx As Single,
                        detailActionHeightPx As Single,
                        itemHeightPx As Single,
                        itemGapPx As Single,
                        itemPaddingPx As Single,
                        itemRadiusPx As Single,
                        badgeMinWidthPx As Single,
                        badgeMaxWidthPx As Single,
                        masterMinWidthPx As Single,
                        masterWidthRatio As Single,
                        masterMaxRatio As Single,
                        summaryWidthPx As Single,
                        maxVisibleItems As Integer,
                        maxDetailLines As Integer,
                        showHeader As Boolean,
                        showHeaderSummary As Boolean,
                        showFooter As Boolean,
                        showItemSubtitle As Boolean,
                        showBadges As Boolean,
                        showDetailEyebrow As Boolean,
                        showDetailSubtitle As Boolean,
                        showDetailActions As Boolean,
                        isStacked As Boolean)
            ' This repeats Create's fallback so the constructor does not dereference Nothing if it
            ' is given no profile.
            Dim resolved = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _ResponsiveProfile = resolved
            _Mode = resolved.Mode
            ' An invalid or non-positive DpiScale becomes 1, and anything below 0.64 is raised to
            ' 0.64. For example, 0.5 is stored as 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(resolved.DpiScale, 1F))
            _ContentInsetPx = PositiveOrZero(contentInsetPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            _FooterGapPx = PositiveOrZero(footerGapPx)
            _PaneGapPx = PositiveOrZero(paneGapPx)
            _PanePaddingPx = PositiveOrZero(panePaddingPx)
            _PaneRadiusPx = PositiveOrZero(paneRadiusPx)
            _DetailPaddingPx = PositiveOrZero(detailPaddingPx)
            _DetailGapPx = PositiveOrZero(detailGapPx)
            ' Line height has a floor of 10. Through Create the smallest value is 24 × 0.64 =
            ' 15.36, so the floor is not reached from there.
            _DetailLineHeightPx = Math.Max(10F, PositiveOrDefault(detailLineHeightPx, 10F))
            _DetailActionHeightPx = PositiveOrZero(detailActionHeightPx)
            ' Item height has a floor of 24. Create's smallest item height is 48 × 0.64 = 30.72.
            _ItemHeightPx = Math.Max(24F, PositiveOrDefault(itemHeightPx, 24F))
            _ItemGapPx = PositiveOrZero(itemGapPx)
            _ItemPaddingPx = PositiveOrZero(itemPaddingPx)
            _ItemRadiusPx = PositiveOrZero(itemRadiusPx)
            _BadgeMinWidthPx = PositiveOrZero(badgeMinWidthPx)
            ' This line reads BadgeMinWidthPx, which was assigned one line above. If it were moved
            ' before that assignment, the maximum would be compared against 0. With a minimum of
            ' 40 and a requested maximum of 30, the maximum becomes 40.
            _BadgeMaxWidthPx = Math.Max(Me.BadgeMinWidthPx, PositiveOrZero(badgeMaxWidthPx))
            _MasterMinWidthPx = PositiveOrZero(masterMinWidthPx)
            ' A non-positive or non-finite ratio takes the fallback, and any other ratio is
            ' clamped to 0.05–1. So 1.5 becomes 1, 0.01 becomes 0.05, and 0 becomes 0.34.
            _MasterWidthRatio = ClampRatio(masterWidthRatio, 0.34F)
            _MasterMaxRatio = ClampRatio(masterMaxRatio, 0.44F)
            _SummaryWidthPx = PositiveOrZero(summaryWidthPx)
            ' At least one item and one detail line are always allowed, whatever the mode table
            ' supplied.
            _MaxVisibleItems = Math.Max(1, maxVisibleItems)
            _MaxDetailLines = Math.Max(1, maxDetailLines)
            _ShowHeader = showHeader
            _ShowHeaderSummary = showHeaderSummary
            _ShowFooter = showFooter
            _ShowItemSubtitle = showItemSubtitle
            _ShowBadges = showBadges
            _ShowDetailEyebrow = showDetailEyebrow
            _ShowDetailSubtitle = showDetailSubtitle
            _ShowDetailActions = showDetailActions
            _IsStacked = isStacked
        End Sub

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOMasterDetailViewLayoutPlan
            Dim resolved = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim dpi = resolved.DpiScale
            ' Each factor is the DPI scale times the profile's own scale, floored at 0.64. DPI 1.5
            ' with ChromeScale 0.5 gives 0.75, while DPI 0.5 with scale 1 gives 0.5, which is
            ' raised to 0.64.
            Dim chrome = Math.Max(0.64F, dpi * resolved.ChromeScale)
            Dim gap = Math.Max(0.64F, dpi * resolved.GapScale)
            Dim content = Math.Max(0.64F, dpi * resolved.ContentScale)
            ' Collapsed hides the header. Only Full and Dense show the header summary, footer,
            ' detail eyebrow, detail actions and badges. Minimal and Collapsed drop both item and
            ' detail subtitles.
            Dim showHeader = resolved.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showHeaderSummary = resolved.Mode = DRAVOLIOResponsiveLayoutMode.[Full] OrElse resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showFooter = resolved.Mode = DRAVOLIOResponsiveLayoutMode.[Full] OrElse resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showItemSubtitle = resolved.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                                   resolved.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showDetailEyebrow = resolved.Mode = DRAVOLIOResponsiveLayoutMode.[Full] OrElse resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showDetailSubtitle = resolved.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                                     resolved.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showDetailActions = resolved.Mode = DRAVOLIOResponsiveLayoutMode.[Full] OrElse resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showBadges = resolved.Mode = DRAVOLIOResponsiveLayoutMode.[Full] OrElse resolved.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            ' In stacked modes the master gets width ratios of 1 instead of 0.34 and 0.44 in the
            ' constructor call below.
            Dim isStacked = resolved.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse
                            resolved.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse
                            resolved.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim maxVisibleItems As Integer
            Dim maxDetailLines As Integer
            ' Full allows 7 items and lines, Dense 6 (Math.Min(6, 7) evaluates to 6), and Compact
            ' 4. Every other mode, including Minimal and Collapsed, gets 3.
            Select Case resolved.Mode
                Case DRAVOLIOResponsiveLayoutMode.[Full]
                    maxVisibleItems = 7
                    maxDetailLines = 7
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleItems = Math.Min(6, 7)
                    maxDetailLines = Math.Min(6, 7)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleItems = 4
                    maxDetailLines = 4
                Case Else
                    maxVisibleItems = 3
                    maxDetailLines = 3
            End Select

            ' Base sizes are multiplied by the matching factor. With all factors at 1 in Full
            ' mode, this gives an inset of 16, a header of 46, items of 64 and a master minimum of
            ' 220. Sections whose flag is off get zero height and gap, and item height drops from
            ' 64 to 48 units when subtitles are hidden.
            Return New DRAVOLIOMasterDetailViewLayoutPlan(
                profile:=resolved,
                contentInsetPx:=16F * chrome,
                headerHeightPx:=If(showHeader, 46F * chrome, 0F),
                headerGapPx:=If(showHeader, 12F * gap, 0F),
                footerHeightPx:=If(showFooter, 28F * chrome, 0F),
                footerGapPx:=If(showFooter, 12F * gap, 0F),
                paneGapPx:=12F * gap,
                panePaddingPx:=10F * chrome,
                paneRadiusPx:=18F * chrome,
                detailPaddingPx:=18F * chrome,
                detailGapPx:=14F * gap,
                detailLineHeightPx:=24F * content,
                detailActionHeightPx:=If(showDetailActions, 34F * chrome, 0F),
                itemHeightPx:=(If(showItemSubtitle, 64F, 48F)) * content,
                itemGapPx:=8F * gap,
                itemPaddingPx:=12F * chrome,
                itemRadiusPx:=14F * chrome,
                badgeMinWidthPx:=40F * chrome,
                badgeMaxWidthPx:=86F * chrome,
                masterMinWidthPx:=220F * chrome,
                masterWidthRatio:=If(isStacked, 1F, 0.34F),
                masterMaxRatio:=If(isStacked, 1F, 0.44F),
                summaryWidthPx:=260F * chrome,
                maxVisibleItems:=maxVisibleItems,
                maxDetailLines:=maxDetailLines,
                showHeader:=showHeader,
                showHeaderSummary:=showHeaderSummary,
                showFooter:=showFooter,
                showItemSubtitle:=showItemSubtitle,
                showBadges:=showBadges,
                showDetailEyebrow:=showDetailEyebrow,
                showDetailSubtitle:=showDetailSubtitle,
                showDetailActions:=showDetailActions,
                isStacked:=isStacked)
        End Function

        ''' <summary>
        ''' These are read-only auto-properties whose backing fields (_Mode, _Dpi, …) are assigned
        ''' only in the constructor.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property ContentInsetPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property PaneGapPx As Single
        Friend ReadOnly Property PanePaddingPx As Single
        Friend ReadOnly Property PaneRadiusPx As Single
        Friend ReadOnly Property DetailPaddingPx As Single
        Friend ReadOnly Property DetailGapPx As Single
        Friend ReadOnly Property DetailLineHeightPx As Single
        Friend ReadOnly Property DetailActionHeightPx As Single
        Friend ReadOnly Property ItemHeightPx As Single
        Friend ReadOnly Property ItemGapPx As Single
        Friend ReadOnly Property ItemPaddingPx As Single
        Friend ReadOnly Property ItemRadiusPx As Single
        Friend ReadOnly Property BadgeMinWidthPx As Single
        Friend ReadOnly Property BadgeMaxWidthPx As Single
        Friend ReadOnly Property MasterMinWidthPx As Single
        Friend ReadOnly Property MasterWidthRatio As Single
        Friend ReadOnly Property MasterMaxRatio As Single
        Friend ReadOnly Property SummaryWidthPx As Single
        Friend ReadOnly Property MaxVisibleItems As Integer
        Friend ReadOnly Property MaxDetailLines As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowHeaderSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowItemSubtitle As Boolean
        Friend ReadOnly Property ShowBadges As Boolean
        Friend ReadOnly Property ShowDetailEyebrow As Boolean
        Friend ReadOnly Property ShowDetailSubtitle As Boolean
        Friend ReadOnly Property ShowDetailActions As Boolean
        Friend ReadOnly Property IsStacked As Boolean

        ''' <summary>
        ''' Zero counts as invalid here and is replaced by the fallback, along with NaN, infinities
        ''' and negatives.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F,
                fallback,
                value)
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, this keeps zero, so hidden sections can carry a zero size.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F,
                0F,
                value)
        End Function

        ''' <summary>
        ''' The 0.05 lower bound applies only to positive finite input. Non-positive and non-finite
        ''' values return the fallback unclamped.
        ''' </summary>
        Private Shared Function ClampRatio(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then Return fallback
            Return Math.Min(1F, Math.Max(0.05F, value))
        End Function

    End Class

End Namespace
