' Turns a responsive layout profile into fixed pixel sizes, visibility switches and visible-item
' limits for drawing a kanban board. Create reads the profile's mode to decide which parts appear
' and how many columns and cards fit. It scales each base DIP size by the DPI and by the chrome,
' gap or content factor, then passes the results to the private constructor, which clamps them
' again. The finished plan is read-only. Its two EnsureVisible methods use the column and card
' limits to work out scroll start indexes that keep a selected item in view.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOKanbanBoardLayoutPlan
        ''' <summary>
        ''' Eight fixed threshold values. Create and the constructor use them to build the fallback
        ''' profile when no profile is supplied.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(860.0F, 460.0F, 680.0F, 360.0F, 420.0F, 260.0F, 240.0F, 170.0F)

        ''' <summary>
        ''' The constructor is private, so every plan is built through this method.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOKanbanBoardLayoutPlan
            ' A Nothing profile is replaced by one resolved from an empty context, an empty size
            ' and the default size with Thresholds, so the code below reads the profile without
            ' null checks.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))
            Dim chromeScale As Single = resolvedProfile.ChromeScale
            Dim gapScale As Single = resolvedProfile.GapScale
            Dim contentScale As Single = resolvedProfile.ContentScale
            Dim dpi As Single = resolvedProfile.DpiScale
            ' Visibility by mode: the header shows in every mode except Collapsed. Its richer form
            ' (passed on as ShowHeaderSummary) and card detail show only in Full and Dense. The
            ' footer shows in Full, Dense and Compact, badges in every mode but Minimal and
            ' Collapsed, and the column count pill wherever the header shows.
            Dim showHeader As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showRichHeader As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                            resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showFooter As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                        resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                        resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact
            Dim showCardDetail As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                            resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showCardBadge As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                                           resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showColumnCountPill As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            ' Column limits per mode: Full 4, Dense 3 (Math.Min(3, 4) evaluates to 3), Compact 2,
            ' and 1 for any other mode such as Minimal or Collapsed.
            Dim maxVisibleColumns As Integer
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleColumns = 4
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleColumns = Math.Min(3, 4)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleColumns = 2
                Case Else
                    maxVisibleColumns = 1
            End Select
            ' Cards per column follow the same pattern: Full 5, Dense 4, Compact 3, and 2 for
            ' every other mode. Each Math.Min call simply yields its first value.
            Dim maxVisibleCardsPerColumn As Integer
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleCardsPerColumn = 5
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleCardsPerColumn = Math.Min(4, 5)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleCardsPerColumn = Math.Min(3, 5)
                Case Else
                    maxVisibleCardsPerColumn = Math.Min(2, 5)
            End Select

            ' Arguments are positional and must match the private constructor's order; most are
            ' Single, so swapping two would still compile. Chrome sizes use ChromeScale, gaps use
            ' GapScale, and only card height uses ContentScale. A hidden header or footer gets 0
            ' for both its height and its gap. For example, at DPI 1.5 with chrome scale 1 the
            ' header becomes 42 × 1.5 = 63 px, and at content scale 1 the card height is 93 px
            ' with detail or 72 px without.
            Return New DRAVOLIOKanbanBoardLayoutPlan(
                resolvedProfile,
                ScaleDip(16.0F, dpi, chromeScale),
                If(showHeader, ScaleDip(42.0F, dpi, chromeScale), 0.0F),
                If(showHeader, ScaleDip(10.0F, dpi, gapScale), 0.0F),
                If(showFooter, ScaleDip(26.0F, dpi, chromeScale), 0.0F),
                If(showFooter, ScaleDip(8.0F, dpi, gapScale), 0.0F),
                ScaleDip(12.0F, dpi, gapScale),
                ScaleDip(10.0F, dpi, chromeScale),
                ScaleDip(34.0F, dpi, chromeScale),
                ScaleDip(18.0F, dpi, chromeScale),
                ScaleDip(If(showCardDetail, 62.0F, 48.0F), dpi, contentScale),
                ScaleDip(8.0F, dpi, gapScale),
                ScaleDip(14.0F, dpi, chromeScale),
                ScaleDip(10.0F, dpi, chromeScale),
                ScaleDip(46.0F, dpi, chromeScale),
                ScaleDip(20.0F, dpi, chromeScale),
                ScaleDip(10.0F, dpi, chromeScale),
                ScaleDip(8.0F, dpi, gapScale),
                ScaleDip(2.0F, dpi, chromeScale),
                ScaleDip(10.0F, dpi, gapScale),
                ScaleDip(220.0F, dpi, chromeScale),
                maxVisibleColumns,
                maxVisibleCardsPerColumn,
                showHeader,
                showRichHeader,
                showFooter,
                showCardDetail,
                showCardBadge,
                showColumnCountPill)
        End Function

        ''' <summary>
        ''' These auto-properties are set once in the constructor through their backing fields. Mode
        ''' and Dpi are copied from the profile instead of being passed in.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property FooterGapPx As Single
        Friend ReadOnly Property ColumnGapPx As Single
        Friend ReadOnly Property ColumnPaddingPx As Single
        Friend ReadOnly Property ColumnHeaderHeightPx As Single
        Friend ReadOnly Property ColumnRadiusPx As Single
        Friend ReadOnly Property CardHeightPx As Single
        Friend ReadOnly Property CardGapPx As Single
        Friend ReadOnly Property CardRadiusPx As Single
        Friend ReadOnly Property CardInnerPaddingPx As Single
        Friend ReadOnly Property BadgeWidthPx As Single
        Friend ReadOnly Property BadgeHeightPx As Single
        Friend ReadOnly Property BadgeRadiusPx As Single
        Friend ReadOnly Property BadgeGapPx As Single
        Friend ReadOnly Property MarkerWidthPx As Single
        Friend ReadOnly Property MarkerInsetPx As Single
        Friend ReadOnly Property SummaryWidthPx As Single
        Friend ReadOnly Property MaxVisibleColumns As Integer
        Friend ReadOnly Property MaxVisibleCardsPerColumn As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowHeaderSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowCardDetail As Boolean
        Friend ReadOnly Property ShowCardBadge As Boolean
        Friend ReadOnly Property ShowColumnCountPill As Boolean

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        headerGapPx As Single,
                        footerHeightPx As Single,
                        footerGapPx As Single,
                        columnGapPx As Single,
                        columnPaddingPx As Single,
                        columnHeaderHeightPx As Single,
                        columnRadiusPx As Single,
                        cardHeightPx As Single,
                        cardGapPx As Single,
                        cardRadiusPx As Single,
                        cardInnerPaddingPx As Single,
                        badgeWidthPx As Single,
                        badgeHeightPx As Single,
                        badgeRadiusPx As Single,
                        badgeGapPx As Single,
                        markerWidthPx As Single,
                        markerInsetPx As Single,
                        summaryWidthPx As Single,
                        maxVisibleColumns As Integer,
                        maxVisibleCardsPerColumn As Integer,
                        showHeader As Boolean,
                        showHeaderSummary As Boolean,
                        showFooter As Boolean,
                        showCardDetail As Boolean,
                        showCardBadge As Boolean,
                        showColumnCountPill As Boolean)
            ' Repeats the fallback from Create so that the stored profile, Mode and Dpi are never
            ' read from Nothing.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))
            _ResponsiveProfile = resolvedProfile
            _Mode = resolvedProfile.Mode
            _Dpi = resolvedProfile.DpiScale
            ' Every measure goes through PositiveOrZero, so NaN, infinite or negative inputs
            ' become 0 before any drawing code uses them.
            _PaddingPx = PositiveOrZero(paddingPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            _FooterGapPx = PositiveOrZero(footerGapPx)
            _ColumnGapPx = PositiveOrZero(columnGapPx)
            _ColumnPaddingPx = PositiveOrZero(columnPaddingPx)
            _ColumnHeaderHeightPx = PositiveOrZero(columnHeaderHeightPx)
            _ColumnRadiusPx = PositiveOrZero(columnRadiusPx)
            _CardHeightPx = PositiveOrZero(cardHeightPx)
            _CardGapPx = PositiveOrZero(cardGapPx)
            _CardRadiusPx = PositiveOrZero(cardRadiusPx)
            _CardInnerPaddingPx = PositiveOrZero(cardInnerPaddingPx)
            _BadgeWidthPx = PositiveOrZero(badgeWidthPx)
            _BadgeHeightPx = PositiveOrZero(badgeHeightPx)
            _BadgeRadiusPx = PositiveOrZero(badgeRadiusPx)
            _BadgeGapPx = PositiveOrZero(badgeGapPx)
            _MarkerWidthPx = PositiveOrZero(markerWidthPx)
            _MarkerInsetPx = PositiveOrZero(markerInsetPx)
            _SummaryWidthPx = PositiveOrZero(summaryWidthPx)
            ' Both limits are floored at 1, so a 0 passed in becomes 1 and the visible window
            ' always holds at least one item.
            _MaxVisibleColumns = Math.Max(1, maxVisibleColumns)
            _MaxVisibleCardsPerColumn = Math.Max(1, maxVisibleCardsPerColumn)
            _ShowHeader = showHeader
            _ShowHeaderSummary = showHeaderSummary
            _ShowFooter = showFooter
            _ShowCardDetail = showCardDetail
            _ShowCardBadge = showCardBadge
            _ShowColumnCountPill = showColumnCountPill
        End Sub

        ''' <summary>
        ''' Returns the left column index that keeps selectedIndex within a window of
        ''' MaxVisibleColumns columns. The rules are in EnsureVisibleIndex.
        ''' </summary>
        Friend Function EnsureVisibleColumnIndex(selectedIndex As Integer,
                                                 currentLeftIndex As Integer,
                                                 columnCount As Integer) As Integer
            Return EnsureVisibleIndex(selectedIndex, currentLeftIndex, columnCount, MaxVisibleColumns)
        End Function

        ''' <summary>
        ''' The same calculation for vertical card scrolling within one column, bounded by
        ''' MaxVisibleCardsPerColumn.
        ''' </summary>
        Friend Function EnsureVisibleCardIndex(selectedIndex As Integer,
                                               currentTopIndex As Integer,
                                               cardCount As Integer) As Integer
            Return EnsureVisibleIndex(selectedIndex, currentTopIndex, cardCount, MaxVisibleCardsPerColumn)
        End Function

        ''' <summary>
        ''' Computes a window start that keeps the selected item visible while moving the window as
        ''' little as possible. The current start is first clamped to the range 0 to itemCount minus
        ''' the capacity. With 10 items and capacity 4, maxStart is 6. A current start of 8 becomes
        ''' 6. Selecting 2 returns 2. Selecting 9 keeps 6, because the window 6 to 9 already shows
        ''' it. From start 0, selecting 5 returns 5 - 4 + 1 = 2.
        ''' </summary>
        Private Shared Function EnsureVisibleIndex(selectedIndex As Integer,
                                                   currentStartIndex As Integer,
                                                   itemCount As Integer,
                                                   visibleCapacity As Integer) As Integer
            ' With no items there is nothing to scroll, so 0 is returned whatever the other inputs
            ' are.
            If itemCount <= 0 Then Return 0
            Dim visibleCount As Integer = Math.Max(1, visibleCapacity)
            Dim maxStartIndex As Integer = Math.Max(0, itemCount - visibleCount)
            Dim startIndex As Integer = Math.Max(0, Math.Min(currentStartIndex, maxStartIndex))
            ' A negative selection leaves nothing to reveal, so only the clamped current start is
            ' returned.
            If selectedIndex < 0 Then Return startIndex
            If selectedIndex < startIndex Then Return Math.Max(0, selectedIndex)
            ' A selection past the end of the window scrolls just far enough to make it the last
            ' visible slot. The result is still capped at maxStartIndex for selections beyond the
            ' list.
            If selectedIndex >= startIndex + visibleCount Then
                Return Math.Max(0, Math.Min(maxStartIndex, selectedIndex - visibleCount + 1))
            End If

            Return startIndex
        End Function

        ''' <summary>
        ''' Converts a DIP size to pixels as value × dpi × scale. NaN, infinite or non-positive
        ''' values give 0, while an invalid dpi or scale falls back to 1. For example, 16 with dpi
        ''' NaN and scale 1.25 gives 20.
        ''' </summary>
        Private Shared Function ScaleDip(valueDip As Single,
                                         dpi As Single,
                                         scale As Single) As Single
            If Single.IsNaN(valueDip) OrElse Single.IsInfinity(valueDip) OrElse valueDip <= 0.0F Then Return 0.0F
            Dim resolvedDpi As Single = If(Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F, 1.0F, dpi)
            Dim resolvedScale As Single = If(Single.IsNaN(scale) OrElse Single.IsInfinity(scale) OrElse scale <= 0.0F, 1.0F, scale)
            Return valueDip * resolvedDpi * resolvedScale
        End Function

        ''' <summary>
        ''' Keeps 0 and positive finite values, and turns NaN, infinities and negatives into 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function
    End Class
End Namespace
