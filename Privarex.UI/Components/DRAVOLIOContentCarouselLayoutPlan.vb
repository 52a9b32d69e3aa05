' Turns a responsive layout profile into a fixed set of pixel sizes and visibility flags for a
' content carousel. Create is the only way to build one. It derives three scale factors from the
' profile's DPI and per-area scales, picks the flags from Mode, multiplies base sizes by the
' matching scale, and passes everything to the private constructor. The constructor sanitizes
' every value again and stores it in read-only properties, so a plan cannot change after it is
' built. When the profile is null, both methods substitute a profile resolved from an empty size
' with this class's Thresholds.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOContentCarouselLayoutPlan
    ''' <summary>
    ''' Shared by every plan. In this file it is used only to resolve a fallback profile when the
    ''' caller passes none.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        820,
        390,
        660,
        320,
        430,
        250,
        240,
        160
    )

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
    ''' <summary>
    ''' Always at least 0.64. A missing, zero, negative, NaN or infinite DpiScale counts as 1.
    ''' </summary>
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property ContentInsetPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property StageGapPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property CardRadiusPx As Single
    Friend ReadOnly Property CardPaddingPx As Single
    ''' <summary>
    ''' Kept within 0.35 to 1 so side cards never grow larger than the centre card.
    ''' </summary>
    Friend ReadOnly Property SideCardScale As Single
    Friend ReadOnly Property SideCardEdgeInsetPx As Single
    Friend ReadOnly Property CenterCardMaxWidthPx As Single
    Friend ReadOnly Property CenterCardMinWidthPx As Single
    Friend ReadOnly Property CenterCardMaxHeightPx As Single
    Friend ReadOnly Property NavButtonSizePx As Single
    Friend ReadOnly Property NavButtonRadiusPx As Single
    Friend ReadOnly Property NavButtonInsetPx As Single
    Friend ReadOnly Property IndicatorSizePx As Single
    Friend ReadOnly Property IndicatorSelectedWidthPx As Single
    Friend ReadOnly Property IndicatorGapPx As Single
    ''' <summary>
    ''' At least 1 indicator, even if zero or a negative number is passed.
    ''' </summary>
    Friend ReadOnly Property MaxVisibleIndicators As Integer
    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowHeaderSummary As Boolean
    Friend ReadOnly Property ShowFooter As Boolean
    Friend ReadOnly Property ShowBoundaryText As Boolean
    Friend ReadOnly Property ShowSideCards As Boolean
    Friend ReadOnly Property ShowNavButtons As Boolean
    Friend ReadOnly Property ShowSubtitle As Boolean
    Friend ReadOnly Property ShowDetail As Boolean

    ''' <summary>
    ''' Every size goes through PositiveOrZero, so a plan never holds a negative, NaN or infinite
    ''' measurement, whatever Create computes.
    ''' </summary>
    Private Sub New(
        profile As DRAVOLIOResponsiveLayoutProfile,
        contentInsetPx As Single,
        headerHeightPx As Single,
        stageGapPx As Single,
        footerHeightPx As Single,
        cardRadiusPx As Single,
        cardPaddingPx As Single,
        sideCardScale As Single,
        sideCardEdgeInsetPx As Single,
        centerCardMaxWidthPx As Single,
        centerCardMinWidthPx As Single,
        centerCardMaxHeightPx As Single,
        navButtonSizePx As Single,
        navButtonRadiusPx As Single,
        navButtonInsetPx As Single,
        indicatorSizePx As Single,
        indicatorSelectedWidthPx As Single,
        indicatorGapPx As Single,
        maxVisibleIndicators As Integer,
        showHeader As Boolean,
        showHeaderSummary As Boolean,
        showFooter As Boolean,
        showBoundaryText As Boolean,
        showSideCards As Boolean,
        showNavButtons As Boolean,
        showSubtitle As Boolean,
        showDetail As Boolean
    )
        ' Uses the same fallback as Create, so Mode and Dpi can always be read here even when the
        ' profile argument is Nothing.
        Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        ResponsiveProfile = safeProfile
        Mode = safeProfile.Mode
        ' Examples: DpiScale 0 gives 1.0, 0.5 gives 0.64 and 1.5 stays 1.5.
        Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
        Me.ContentInsetPx = PositiveOrZero(contentInsetPx)
        Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
        Me.StageGapPx = PositiveOrZero(stageGapPx)
        Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
        Me.CardRadiusPx = PositiveOrZero(cardRadiusPx)
        Me.CardPaddingPx = PositiveOrZero(cardPaddingPx)
        ' Examples: 0 falls back to 0.76, 0.2 is raised to 0.35 and 1.4 is capped at 1.0.
        Me.SideCardScale = Math.Min(1.0F, Math.Max(0.35F, PositiveOrDefault(sideCardScale, 0.76F)))
        Me.SideCardEdgeInsetPx = PositiveOrZero(sideCardEdgeInsetPx)
        Me.CenterCardMaxWidthPx = PositiveOrZero(centerCardMaxWidthPx)
        Me.CenterCardMinWidthPx = PositiveOrZero(centerCardMinWidthPx)
        Me.CenterCardMaxHeightPx = PositiveOrZero(centerCardMaxHeightPx)
        Me.NavButtonSizePx = PositiveOrZero(navButtonSizePx)
        Me.NavButtonRadiusPx = PositiveOrZero(navButtonRadiusPx)
        Me.NavButtonInsetPx = PositiveOrZero(navButtonInsetPx)
        Me.IndicatorSizePx = PositiveOrZero(indicatorSizePx)
        Me.IndicatorSelectedWidthPx = PositiveOrZero(indicatorSelectedWidthPx)
        Me.IndicatorGapPx = PositiveOrZero(indicatorGapPx)
        Me.MaxVisibleIndicators = Math.Max(1, maxVisibleIndicators)
        Me.ShowHeader = showHeader
        Me.ShowHeaderSummary = showHeaderSummary
        Me.ShowFooter = showFooter
        Me.ShowBoundaryText = showBoundaryText
        Me.ShowSideCards = showSideCards
        Me.ShowNavButtons = showNavButtons
        Me.ShowSubtitle = showSubtitle
        Me.ShowDetail = showDetail
    End Sub

    ''' <summary>
    ''' Chooses the base measurements and visibility for the profile's mode and delegates all
    ''' clamping to the constructor.
    ''' </summary>
    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOContentCarouselLayoutPlan
        Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        Dim dpiScale = safeProfile.DpiScale
        ' The raw DpiScale is used here, not the sanitized Dpi property, and each product is
        ' floored at 0.64. Example: DpiScale 1 with ChromeScale 0.5 gives 0.64, so the header is
        ' 42 × 0.64 = 26.88 px rather than 21 px.
        Dim chromeScale = Math.Max(0.64F, dpiScale * safeProfile.ChromeScale)
        Dim gapScale = Math.Max(0.64F, dpiScale * safeProfile.GapScale)
        Dim contentScale = Math.Max(0.64F, dpiScale * safeProfile.ContentScale)
        ' Collapsed hides the header, footer, nav buttons and subtitle. The summary, boundary text
        ' and side cards appear only in Full and Dense. Detail also appears in Compact.
        Dim showHeader = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim showHeaderSummary = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim showFooter = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim showBoundaryText = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim showSideCards = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim showNavButtons = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim showSubtitle = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim showDetail = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact
        ' Full and Dense allow up to 8 indicator dots. Every other mode allows 5.
        Dim maxIndicators = If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, 8, 5)

        ' Arguments are positional and almost all are Single, so reordering them would silently
        ' swap measurements. A hidden header or footer gets height 0 so it reserves no space.
        ' Dense shrinks side cards to 0.7 instead of 0.76. The centre card's minimum width drops
        ' from 230 to 140 scaled units when side cards are hidden.
        Return New DRAVOLIOContentCarouselLayoutPlan(
            safeProfile,
            16! * chromeScale,
            If(showHeader, 42! * chromeScale, 0.0F),
            12! * gapScale,
            If(showFooter, 34! * chromeScale, 0.0F),
            20! * chromeScale,
            18! * chromeScale,
            If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, 0.7F, 0.76F),
            14! * gapScale,
            450! * contentScale,
            If(showSideCards, 230! * contentScale, 140! * contentScale),
            194! * contentScale,
            34! * chromeScale,
            17! * chromeScale,
            14! * gapScale,
            6! * chromeScale,
            18! * chromeScale,
            6! * gapScale,
            maxIndicators,
            showHeader,
            showHeaderSummary,
            showFooter,
            showBoundaryText,
            showSideCards,
            showNavButtons,
            showSubtitle,
            showDetail
        )
    End Function

    ''' <summary>
    ''' Treats zero as invalid, unlike PositiveOrZero, because a scale of zero would collapse
    ''' everything it multiplies.
    ''' </summary>
    Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then
            Return fallback
        End If
        Return value
    End Function

    ''' <summary>
    ''' Allows zero and maps NaN, infinity and negative values to 0.
    ''' </summary>
    Private Shared Function PositiveOrZero(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then
            Return 0
        End If
        Return value
    End Function
End Class
End Namespace
