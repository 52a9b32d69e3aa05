Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Shared intrinsic size facts of the built-in controls, in logical pixels before profile
    ''' scaling (DRAVOLIOSizeResolver applies the intent and the size profile afterwards). Every
    ''' input length is sanitized: NaN, infinite and negative values count as 0 unless noted.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOIntrinsicControlSizeMetrics

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Where a progress bar's label sits relative to its track.
        ''' </summary>
        Friend Enum DRAVOLIOProgressBarIntrinsicLabelAxis
            None
            VerticalBlock
            HorizontalSide
        End Enum

        Private Const StandardControlHeight As Single = 32.0F
        Private Const FocusRingOverflow As Single = 2.0F

#Region "Shared"

        ''' <summary>
        ''' Room painted around the slot by focus rings.
        ''' </summary>
        Friend Shared ReadOnly DefaultVisualOverflowInset As New DRAVOLIOLayoutInset(FocusRingOverflow)

        ''' <summary>
        ''' Room painted around an input field by its focus ring and validation stroke.
        ''' </summary>
        Friend Shared ReadOnly InputVisualOverflowInset As New DRAVOLIOLayoutInset(3.0F)

        ''' <summary>
        ''' Nothing becomes an unbounded context with default density, scale 1 and no theme.
        ''' </summary>
        Friend Shared Function EnsureContext(context As DRAVOLIOSizeContext) As DRAVOLIOSizeContext
            If context IsNot Nothing Then Return context
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, Theming.DRAVOLIOThemeContext))
        End Function

        Friend Shared Function SanitizeLength(value As Single) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value)
        End Function

        ''' <summary>
        ''' Each axis of availableSize that is NaN or negative is taken from the context, or is
        ''' unbounded when there is no context. Positive infinity is kept.
        ''' </summary>
        Friend Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize
            Return New SKSize(ResolveAvailableLength(availableSize.Width, If(context Is Nothing, Single.PositiveInfinity, context.AvailableSize.Width)),
                              ResolveAvailableLength(availableSize.Height, If(context Is Nothing, Single.PositiveInfinity, context.AvailableSize.Height)))
        End Function

        ''' <summary>
        ''' Grows the hit area on each axis until it reaches the density's minimum touch target
        ''' (Compact 32, Default 40, TouchFriendly 48), half on each side.
        ''' </summary>
        Friend Shared Function CreateTouchHitOverflowInset(desiredSize As SKSize, density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
            Dim horizontal As Single = TouchShortfall(desiredSize.Width, density)
            Dim vertical As Single = TouchShortfall(desiredSize.Height, density)
            Return New DRAVOLIOLayoutInset(horizontal, vertical, horizontal, vertical)
        End Function

        ''' <summary>
        ''' Like CreateTouchHitOverflowInset, for the height only (wide controls such as inputs).
        ''' </summary>
        Friend Shared Function CreateVerticalTouchHitOverflowInset(desiredSize As SKSize, density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
            Dim vertical As Single = TouchShortfall(desiredSize.Height, density)
            Return New DRAVOLIOLayoutInset(0.0F, vertical, 0.0F, vertical)
        End Function

        Friend Shared Function CreateCollectionContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(4.0F)
        End Function

        Friend Shared Function CreateCollectionVisualOverflowInset(overflow As Single) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(SanitizeLength(overflow))
        End Function

#End Region

#Region "Buttons"

        Friend Shared Function CreateButtonContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(16.0F, 6.0F, 16.0F, 6.0F)
        End Function

        ''' <summary>
        ''' Text plus 16 padding a side and, with an icon, 16 for the icon and 8 gap beside the
        ''' text (leading) or above it (not leading); at least 32 high. A positive preferred width
        ''' or height replaces the measured one, and the result never drops below the minimum.
        ''' </summary>
        Friend Shared Function ResolveButtonDesiredSize(textSize As SKSize, hasText As Boolean, hasIcon As Boolean, iconLeading As Boolean, preferredWidth As Single, preferredHeight As Single, minWidth As Single, minHeight As Single) As SKSize
            Dim textWidth As Single = If(hasText, SanitizeLength(textSize.Width), 0.0F)
            Dim textHeight As Single = If(hasText, SanitizeLength(textSize.Height), 0.0F)
            Dim contentWidth As Single = textWidth
            Dim contentHeight As Single = textHeight
            If hasIcon Then
                If iconLeading Then
                    contentWidth += 16.0F + If(hasText, 8.0F, 0.0F)
                    contentHeight = Math.Max(contentHeight, 16.0F)
                Else
                    contentWidth = Math.Max(contentWidth, 16.0F)
                    contentHeight += 16.0F + If(hasText, 8.0F, 0.0F)
                End If
            End If
            Dim measured As New SKSize(contentWidth + 32.0F, Math.Max(StandardControlHeight, contentHeight + 12.0F))
            Return ResolveButtonPreferredSize(preferredWidth, preferredHeight, measured.Width, measured.Height, minWidth, minHeight)
        End Function

        ''' <summary>
        ''' The explicit minimum, but never below 24 x 24.
        ''' </summary>
        Friend Shared Function ResolveButtonMinimumSize(minWidth As Single, minHeight As Single) As SKSize
            Return New SKSize(Math.Max(24.0F, SanitizeLength(minWidth)), Math.Max(24.0F, SanitizeLength(minHeight)))
        End Function

        ''' <summary>
        ''' A positive preferred length wins, then a positive fallback, then 96 x 32; the result is
        ''' kept at or above the minimum.
        ''' </summary>
        Friend Shared Function ResolveButtonPreferredSize(preferredWidth As Single, preferredHeight As Single, fallbackWidth As Single, fallbackHeight As Single, minWidth As Single, minHeight As Single) As SKSize
            Dim width As Single = FirstPositive(preferredWidth, fallbackWidth, 96.0F)
            Dim height As Single = FirstPositive(preferredHeight, fallbackHeight, StandardControlHeight)
            Dim minimum As SKSize = ResolveButtonMinimumSize(minWidth, minHeight)
            Return New SKSize(Math.Max(width, minimum.Width), Math.Max(height, minimum.Height))
        End Function

        Friend Shared Function ResolveGlyphButtonDesiredSize(isToolbar As Boolean) As SKSize
            Return If(isToolbar, New SKSize(32.0F, 32.0F), New SKSize(28.0F, 28.0F))
        End Function

        Friend Shared Function ResolveGlyphButtonMinimumSize() As SKSize
            Return New SKSize(24.0F, 24.0F)
        End Function

        Friend Shared Function CreateGlyphButtonContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(6.0F)
        End Function

        Friend Shared Function CreateGlyphButtonVisualOverflowInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(FocusRingOverflow)
        End Function

        Friend Shared Function ResolveMenuButtonDefaultSize() As SKSize
            Return New SKSize(96.0F, StandardControlHeight)
        End Function

        Friend Shared Function ResolveMenuButtonMinimumSize() As SKSize
            Return New SKSize(64.0F, 28.0F)
        End Function

        ''' <summary>
        ''' Text padding plus room for the drop-down chevron on the right.
        ''' </summary>
        Friend Shared Function CreateMenuButtonContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(12.0F, 6.0F, 28.0F, 6.0F)
        End Function

        ''' <summary>
        ''' A WinForms width kept at or above the minimum menu button width.
        ''' </summary>
        Friend Shared Function ResolveMenuButtonWidth(value As Integer) As Integer
            Return Math.Max(CInt(ResolveMenuButtonMinimumSize().Width), value)
        End Function

        Friend Shared Function ResolveMenuButtonHeight(value As Integer) As Integer
            Return Math.Max(CInt(ResolveMenuButtonMinimumSize().Height), value)
        End Function

#End Region

#Region "Choice controls"

        ''' <summary>
        ''' The width left for the label beside a glyph: available minus glyph, gap and both
        ''' paddings. An unbounded or invalid width stays unbounded.
        ''' </summary>
        Friend Shared Function ResolveSelectionLabelAvailableWidth(availableWidth As Single, glyphWidth As Single, gap As Single, paddingX As Single) As Single
            If Single.IsNaN(availableWidth) OrElse Single.IsInfinity(availableWidth) OrElse availableWidth <= 0.0F Then Return Single.PositiveInfinity
            Return Math.Max(0.0F, availableWidth - SanitizeLength(glyphWidth) - SanitizeLength(gap) - SanitizeLength(paddingX) * 2.0F)
        End Function

        ''' <summary>
        ''' Glyph, then gap and label when there is text, inside the horizontal padding; at least
        ''' minHeight high. A finite positive available width caps the width.
        ''' </summary>
        Friend Shared Function ResolveChoiceControlDesiredSize(glyphWidth As Single, glyphHeight As Single, minHeight As Single, gap As Single, paddingX As Single, paddingY As Single, textSize As SKSize, hasText As Boolean, availableWidth As Single) As SKSize
            Dim width As Single = SanitizeLength(paddingX) * 2.0F + SanitizeLength(glyphWidth)
            Dim contentHeight As Single = SanitizeLength(glyphHeight)
            If hasText Then
                width += SanitizeLength(gap) + SanitizeLength(textSize.Width)
                contentHeight = Math.Max(contentHeight, SanitizeLength(textSize.Height))
            End If
            If Not Single.IsNaN(availableWidth) AndAlso Not Single.IsInfinity(availableWidth) AndAlso availableWidth > 0.0F Then
                width = Math.Min(width, availableWidth)
            End If
            Return New SKSize(width, Math.Max(SanitizeLength(minHeight), contentHeight + SanitizeLength(paddingY) * 2.0F))
        End Function

        ''' <summary>
        ''' Like the desired size, but the label counts at most minTextWidth wide and the height
        ''' only covers the glyph.
        ''' </summary>
        Friend Shared Function ResolveChoiceControlMinimumSize(glyphWidth As Single, glyphHeight As Single, minHeight As Single, gap As Single, paddingX As Single, minTextWidth As Single, paddingY As Single, textSize As SKSize, hasText As Boolean) As SKSize
            Dim width As Single = SanitizeLength(paddingX) * 2.0F + SanitizeLength(glyphWidth)
            If hasText Then width += SanitizeLength(gap) + Math.Min(SanitizeLength(textSize.Width), SanitizeLength(minTextWidth))
            Return New SKSize(width, Math.Max(SanitizeLength(minHeight), SanitizeLength(glyphHeight) + SanitizeLength(paddingY) * 2.0F))
        End Function

        ''' <summary>
        ''' Total label widths plus 14 padding a side per segment, 2 between segments and 4 of
        ''' track padding a side; at least the profile-neutral height.
        ''' </summary>
        Friend Shared Function ResolveSegmentedControlDesiredSize(totalTextWidth As Single, maxTextHeight As Single, segmentCount As Integer, profileNeutralHeight As Single) As SKSize
            Dim count As Integer = Math.Max(0, segmentCount)
            Dim width As Single = SanitizeLength(totalTextWidth) + count * 28.0F + Math.Max(0, count - 1) * 2.0F + 8.0F
            Return New SKSize(Math.Max(64.0F, width), Math.Max(SanitizeLength(profileNeutralHeight), SanitizeLength(maxTextHeight) + 12.0F))
        End Function

        ''' <summary>
        ''' Keeps the desired height; the width may shrink to 96 (segments then truncate).
        ''' </summary>
        Friend Shared Function ResolveSegmentedControlMinimumSize(desiredSize As SKSize) As SKSize
            Return New SKSize(Math.Min(SanitizeLength(desiredSize.Width), 96.0F), SanitizeLength(desiredSize.Height))
        End Function

        ''' <summary>
        ''' 32 divided by the profile's height scale, so after profile scaling the control is 32
        ''' high in every profile.
        ''' </summary>
        Friend Shared Function ResolveSegmentedControlProfileNeutralHeight(profile As DRAVOLIOSizeProfile) As Single
            Return StandardControlHeight / DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        Friend Shared Function CreateSegmentedControlContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(4.0F)
        End Function

        ''' <summary>
        ''' The widest label plus content padding, inside the outer padding (capped to a finite
        ''' available width); one preferred row per item.
        ''' </summary>
        Friend Shared Function ResolveSelectorItemDesiredSize(itemCount As Integer, maxLabelWidth As Single, availableWidth As Single, outerPadding As Single, contentPaddingX As Single, preferredRowHeight As Single) As SKSize
            Dim outer As Single = SanitizeLength(outerPadding)
            Dim width As Single = SanitizeLength(maxLabelWidth) + SanitizeLength(contentPaddingX) * 2.0F + outer * 2.0F
            If Not Single.IsNaN(availableWidth) AndAlso Not Single.IsInfinity(availableWidth) AndAlso availableWidth > 0.0F Then width = Math.Min(width, availableWidth)
            Return New SKSize(width, Math.Max(1, itemCount) * SanitizeLength(preferredRowHeight) + outer * 2.0F)
        End Function

        Friend Shared Function ResolveSelectorItemMinimumSize(minRowHeight As Single, outerPadding As Single) As SKSize
            Dim outer As Single = SanitizeLength(outerPadding)
            Return New SKSize(80.0F + outer * 2.0F, SanitizeLength(minRowHeight) + outer * 2.0F)
        End Function

        Friend Shared Function CreateSelectorItemContentInset(outerPadding As Single) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(SanitizeLength(outerPadding))
        End Function

        ''' <summary>
        ''' A visible surface paints its focus ring outside the slot; without one nothing overflows.
        ''' </summary>
        Friend Shared Function CreateSelectorItemVisualOverflowInset(surfaceVisible As Boolean) As DRAVOLIOLayoutInset
            Return If(surfaceVisible, New DRAVOLIOLayoutInset(FocusRingOverflow), DRAVOLIOLayoutInset.Empty)
        End Function

#End Region

#Region "Inputs"

        ''' <summary>
        ''' 240 wide (or a smaller finite available width), 32 high; 96 high when multiline.
        ''' </summary>
        Friend Shared Function ResolveTextInputDesiredSize(availableSize As SKSize, isMultiline As Boolean) As SKSize
            Dim width As Single = 240.0F
            If Not Single.IsNaN(availableSize.Width) AndAlso Not Single.IsInfinity(availableSize.Width) AndAlso availableSize.Width > 0.0F Then
                width = Math.Max(ResolveTextInputMinimumSize(isMultiline).Width, Math.Min(width, availableSize.Width))
            End If
            Return New SKSize(width, If(isMultiline, 96.0F, StandardControlHeight))
        End Function

        Friend Shared Function ResolveTextInputMinimumSize(isMultiline As Boolean) As SKSize
            Return If(isMultiline, New SKSize(120.0F, 64.0F), New SKSize(80.0F, 28.0F))
        End Function

        ''' <summary>
        ''' 12 padding a side, 36 on the left with a leading icon, plus any width reserved on the
        ''' right for accessories.
        ''' </summary>
        Friend Shared Function CreateTextInputContentInset(hasLeftIcon As Boolean, rightReservedWidth As Single) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(If(hasLeftIcon, 36.0F, 12.0F), 6.0F, 12.0F + SanitizeLength(rightReservedWidth), 6.0F)
        End Function

        ''' <summary>
        ''' The text plus padding and the chevron segment, at least 120 wide, 32 high.
        ''' </summary>
        Friend Shared Function ResolveComboBoxDesiredSize(textWidth As Single) As SKSize
            Dim inset As DRAVOLIOLayoutInset = CreateComboBoxContentInset()
            Return New SKSize(Math.Max(120.0F, SanitizeLength(textWidth) + inset.Horizontal), StandardControlHeight)
        End Function

        Friend Shared Function ResolveComboBoxMinimumSize() As SKSize
            Return New SKSize(88.0F, 28.0F)
        End Function

        ''' <summary>
        ''' Text padding plus the 28 chevron segment on the right.
        ''' </summary>
        Friend Shared Function CreateComboBoxContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(12.0F, 6.0F, 40.0F, 6.0F)
        End Function

        ''' <summary>
        ''' At least the anchor width; wider items widen the list up to 480 logical units, with 24
        ''' units of row padding. An empty list is as wide as the anchor.
        ''' </summary>
        Friend Shared Function ResolveComboBoxDropdownPreferredWidthPx(anchorWidthPx As Single, preferredItemWidthPx As Single, itemCount As Integer, dpi As Single) As Single
            Dim scale As Single = If(Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F, 1.0F, dpi)
            Dim anchor As Single = SanitizeLength(anchorWidthPx)
            If itemCount <= 0 Then Return anchor
            Dim wanted As Single = Math.Min(SanitizeLength(preferredItemWidthPx) + 24.0F * scale, 480.0F * scale)
            Return Math.Max(anchor, wanted)
        End Function

        Friend Shared Function ResolveTooltipDesiredSize(textSize As SKSize, availableSize As SKSize) As SKSize
            Dim inset As DRAVOLIOLayoutInset = CreateTooltipContentInset()
            Dim width As Single = SanitizeLength(textSize.Width) + inset.Horizontal
            If Not Single.IsNaN(availableSize.Width) AndAlso Not Single.IsInfinity(availableSize.Width) AndAlso availableSize.Width > 0.0F Then width = Math.Min(width, availableSize.Width)
            Return New SKSize(Math.Max(ResolveTooltipMinimumSize().Width, width), Math.Max(ResolveTooltipMinimumSize().Height, SanitizeLength(textSize.Height) + inset.Vertical))
        End Function

        Friend Shared Function ResolveTooltipMinimumSize() As SKSize
            Return New SKSize(32.0F, 24.0F)
        End Function

        Friend Shared Function CreateTooltipContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(10.0F, 6.0F, 10.0F, 6.0F)
        End Function

#End Region

#Region "Text"

        ''' <summary>
        ''' The width the label text may wrap in: the available width minus the side paddings. A
        ''' width of 0 or less, or an infinite or NaN width, means unbounded.
        ''' </summary>
        Friend Shared Function ResolveLabelTextMeasureWidth(availableWidth As Single, paddingLeft As Single, paddingRight As Single) As Single
            If Single.IsNaN(availableWidth) OrElse Single.IsInfinity(availableWidth) OrElse availableWidth <= 0.0F Then Return Single.PositiveInfinity
            Return Math.Max(1.0F, availableWidth - SanitizeLength(paddingLeft) - SanitizeLength(paddingRight))
        End Function

        Friend Shared Function ResolveLabelDesiredSize(textSize As SKSize, paddingLeft As Single, paddingTop As Single, paddingRight As Single, paddingBottom As Single) As SKSize
            Return New SKSize(SanitizeLength(textSize.Width) + SanitizeLength(paddingLeft) + SanitizeLength(paddingRight),
                              SanitizeLength(textSize.Height) + SanitizeLength(paddingTop) + SanitizeLength(paddingBottom))
        End Function

        ''' <summary>
        ''' The title text, plus 9 below for the divider when it is drawn, and 4 of breathing room.
        ''' </summary>
        Friend Shared Function ResolveTitleDesiredSize(textSize As SKSize, drawDivider As Boolean) As SKSize
            Return New SKSize(SanitizeLength(textSize.Width), SanitizeLength(textSize.Height) + If(drawDivider, 9.0F, 0.0F) + 4.0F)
        End Function

        ''' <summary>
        ''' Same height as desired; the width may shrink to 48 (the title then truncates).
        ''' </summary>
        Friend Shared Function ResolveTitleMinimumSize(textSize As SKSize, drawDivider As Boolean) As SKSize
            Dim desired As SKSize = ResolveTitleDesiredSize(textSize, drawDivider)
            Return New SKSize(Math.Min(desired.Width, 48.0F), desired.Height)
        End Function

        Friend Shared Function CreateTitleContentInset(drawDivider As Boolean) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(0.0F, 0.0F, 0.0F, If(drawDivider, 9.0F, 0.0F))
        End Function

        ''' <summary>
        ''' The path text plus 10 padding a side, at least 28 high.
        ''' </summary>
        Friend Shared Function ResolvePathDisplayDesiredSize(textSize As SKSize) As SKSize
            Dim inset As DRAVOLIOLayoutInset = CreatePathDisplayContentInset()
            Return New SKSize(Math.Max(ResolvePathDisplayMinimumSize().Width, SanitizeLength(textSize.Width) + inset.Horizontal), Math.Max(28.0F, SanitizeLength(textSize.Height) + inset.Vertical))
        End Function

        Friend Shared Function ResolvePathDisplayMinimumSize() As SKSize
            Return New SKSize(80.0F, 28.0F)
        End Function

        Friend Shared Function ResolvePathDisplayMaximumSize() As SKSize
            Return New SKSize(Single.PositiveInfinity, 36.0F)
        End Function

        Friend Shared Function CreatePathDisplayContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(10.0F, 4.0F, 10.0F, 4.0F)
        End Function

        Friend Shared Function CreatePathDisplayVisualOverflowInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(FocusRingOverflow)
        End Function

#End Region

#Region "Collections"

        ''' <summary>
        ''' Shows between 3 and 8 rows.
        ''' </summary>
        Friend Shared Function ResolveListBoxVisibleRows(itemCount As Integer) As Integer
            Return Math.Max(3, Math.Min(8, itemCount))
        End Function

        ''' <summary>
        ''' The longest item text plus 32 of row padding (at least 160 and the scroll content
        ''' width), and the visible rows plus the 8 of collection padding.
        ''' </summary>
        Friend Shared Function ResolveListBoxDesiredSize(scrollContentSize As SKSize, longestTextWidth As Single, visibleRows As Integer, rowHeight As Single) As SKSize
            Dim width As Single = Math.Max(160.0F, Math.Max(SanitizeLength(longestTextWidth) + 32.0F, SanitizeLength(scrollContentSize.Width)))
            Return New SKSize(width, Math.Max(1, visibleRows) * SanitizeLength(rowHeight) + CreateCollectionContentInset().Vertical)
        End Function

        Friend Shared Function ResolveListBoxMinimumSize(rowHeight As Single) As SKSize
            Return New SKSize(120.0F, SanitizeLength(rowHeight) * 2.0F + CreateCollectionContentInset().Vertical)
        End Function

        ''' <summary>
        ''' Between 3 and 10 rows, plus the header in details view.
        ''' </summary>
        Friend Shared Function ResolveListViewPreferredViewportHeight(itemCount As Integer, rowHeight As Single, isDetails As Boolean, headerHeight As Single) As Single
            Dim rows As Integer = Math.Max(3, Math.Min(10, itemCount))
            Return rows * SanitizeLength(rowHeight) + If(isDetails, SanitizeLength(headerHeight), 0.0F)
        End Function

        ''' <summary>
        ''' A finite positive available width, or 360.
        ''' </summary>
        Friend Shared Function ResolveListViewViewportSize(availableWidth As Single, preferredHeight As Single) As SKSize
            Dim width As Single = If(Single.IsNaN(availableWidth) OrElse Single.IsInfinity(availableWidth) OrElse availableWidth <= 0.0F, 360.0F, availableWidth)
            Return New SKSize(width, SanitizeLength(preferredHeight))
        End Function

        ''' <summary>
        ''' The viewport width (widened up to 480 by wider content) and the preferred height.
        ''' </summary>
        Friend Shared Function ResolveListViewDesiredSize(viewportSize As SKSize, contentSize As SKSize, preferredHeight As Single) As SKSize
            Dim width As Single = Math.Max(SanitizeLength(viewportSize.Width), Math.Min(SanitizeLength(contentSize.Width), 480.0F))
            Return New SKSize(Math.Max(ResolveListViewMinimumSize().Width, width), Math.Max(ResolveListViewMinimumSize().Height, SanitizeLength(preferredHeight)))
        End Function

        Friend Shared Function ResolveListViewMinimumSize() As SKSize
            Return New SKSize(160.0F, 96.0F)
        End Function

        ''' <summary>
        ''' The scrollable content width: the viewport, or the widest text plus 32 of row padding
        ''' when that is wider.
        ''' </summary>
        Friend Shared Function ResolveListViewTextContentWidth(viewportWidth As Single, maxTextWidth As Single) As Single
            Return Math.Max(SanitizeLength(viewportWidth), SanitizeLength(maxTextWidth) + 32.0F)
        End Function

        ''' <summary>
        ''' A finite positive available width (or 280), and between 3 and 12 rows.
        ''' </summary>
        Friend Shared Function ResolveTreeViewportSize(availableWidth As Single, visibleCount As Integer, rowHeight As Single) As SKSize
            Dim width As Single = If(Single.IsNaN(availableWidth) OrElse Single.IsInfinity(availableWidth) OrElse availableWidth <= 0.0F, 280.0F, availableWidth)
            Return New SKSize(width, Math.Max(3, Math.Min(12, visibleCount)) * SanitizeLength(rowHeight))
        End Function

        Friend Shared Function ResolveTreeDesiredSize(viewportSize As SKSize, contentSize As SKSize) As SKSize
            Dim width As Single = Math.Max(SanitizeLength(viewportSize.Width), Math.Min(SanitizeLength(contentSize.Width), 480.0F))
            Return New SKSize(Math.Max(ResolveTreeMinimumSize().Width, width), Math.Max(ResolveTreeMinimumSize().Height, SanitizeLength(viewportSize.Height)))
        End Function

        Friend Shared Function ResolveTreeMinimumSize() As SKSize
            Return New SKSize(160.0F, 96.0F)
        End Function

        Friend Shared Function CreateTreeContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(4.0F)
        End Function

        ''' <summary>
        ''' Header 36 and rows 32 by default; otherwise rows are kept within 20..96 and the header
        ''' within 24..120.
        ''' </summary>
        Friend Shared Function NormalizeDataGridExtent(value As Single, isHeader As Boolean) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return If(isHeader, 36.0F, StandardControlHeight)
            If isHeader Then Return Math.Max(24.0F, Math.Min(120.0F, value))
            Return Math.Max(20.0F, Math.Min(96.0F, value))
        End Function

        Friend Shared Function ResolveDataGridDesiredWidth(columnsWidth As Single) As Single
            Return Math.Max(320.0F, SanitizeLength(columnsWidth))
        End Function

        ''' <summary>
        ''' The columns width, and the header plus between 3 and 12 visible rows.
        ''' </summary>
        Friend Shared Function ResolveDataGridDesiredSize(columnsWidth As Single, headerHeight As Single, rowHeight As Single, visibleRowCount As Integer) As SKSize
            Dim rows As Integer = Math.Max(3, Math.Min(12, visibleRowCount))
            Return New SKSize(ResolveDataGridDesiredWidth(columnsWidth), NormalizeDataGridExtent(headerHeight, True) + rows * NormalizeDataGridExtent(rowHeight, False))
        End Function

        Friend Shared Function ResolveDataGridMinimumSize(headerHeight As Single, rowHeight As Single) As SKSize
            Return New SKSize(200.0F, NormalizeDataGridExtent(headerHeight, True) + 2.0F * NormalizeDataGridExtent(rowHeight, False))
        End Function

        ''' <summary>
        ''' The full scrollable extent: the columns width and the header plus every row.
        ''' </summary>
        Friend Shared Function ResolveDataGridScrollContentSize(columnsWidth As Single, headerHeight As Single, rowHeight As Single, rowCount As Integer) As SKSize
            Return New SKSize(ResolveDataGridDesiredWidth(columnsWidth), NormalizeDataGridExtent(headerHeight, True) + Math.Max(0, rowCount) * NormalizeDataGridExtent(rowHeight, False))
        End Function

        ''' <summary>
        ''' At least 480 x 320; taller content grows the height up to 560.
        ''' </summary>
        Friend Shared Function ResolveFileBrowserDesiredSize(listDesiredSize As SKSize, scrollContentSize As SKSize, itemCount As Integer, availableSize As SKSize) As SKSize
            Dim width As Single = Math.Max(480.0F, SanitizeLength(listDesiredSize.Width))
            Dim contentHeight As Single = If(itemCount > 0, Math.Max(SanitizeLength(listDesiredSize.Height), SanitizeLength(scrollContentSize.Height)), 0.0F)
            Dim height As Single = Math.Max(320.0F, Math.Min(560.0F, contentHeight))
            If Not Single.IsNaN(availableSize.Width) AndAlso Not Single.IsInfinity(availableSize.Width) AndAlso availableSize.Width > 0.0F Then
                width = Math.Max(ResolveFileBrowserMinimumSize().Width, Math.Min(width, availableSize.Width))
            End If
            Return New SKSize(width, height)
        End Function

        Friend Shared Function ResolveFileBrowserMinimumSize() As SKSize
            Return New SKSize(280.0F, 200.0F)
        End Function

        Friend Shared Function CreateFileBrowserContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(8.0F)
        End Function

        ''' <summary>
        ''' As many 120 x 96 tiles (8 apart, 8 padding) as fit a finite width, else up to 4 a row.
        ''' </summary>
        Friend Shared Function ResolveTileBoxDesiredSize(itemCount As Integer, availableSize As SKSize) As SKSize
            Dim count As Integer = Math.Max(1, itemCount)
            Dim columns As Integer
            If Single.IsNaN(availableSize.Width) OrElse Single.IsInfinity(availableSize.Width) OrElse availableSize.Width <= 0.0F Then
                columns = Math.Min(count, 4)
            Else
                columns = Math.Max(1, Math.Min(count, CInt(Math.Floor((availableSize.Width - 16.0F + 8.0F) / 128.0F))))
            End If
            Dim rows As Integer = CInt(Math.Ceiling(count / columns))
            Return New SKSize(columns * 128.0F - 8.0F + 16.0F, rows * 104.0F - 8.0F + 16.0F)
        End Function

        Friend Shared Function ResolveTileBoxMinimumSize() As SKSize
            Return New SKSize(136.0F, 112.0F)
        End Function

        Friend Shared Function CreateTileBoxContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(8.0F)
        End Function

        Friend Shared Function CreateTileBoxVisualOverflowInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(4.0F)
        End Function

#End Region

#Region "Bars and panels"

        ''' <summary>
        ''' 32 divided by the profile's height scale, so the menu bar keeps one height in every
        ''' profile.
        ''' </summary>
        Friend Shared Function ResolveMenuBarProfileNeutralHeight(profile As DRAVOLIOSizeProfile) As Single
            Return StandardControlHeight / DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        ''' <summary>
        ''' Fixed items, the minimum widths of fill items and the gaps between items, inside the
        ''' horizontal padding; an empty toolbar reserves one default button. The height is one
        ''' item plus the vertical inset on both sides.
        ''' </summary>
        Friend Shared Function ResolveToolbarDesiredSize(itemCount As Integer, fixedWidth As Single, minimumFillWidth As Single, horizontalPadding As Single, verticalInset As Single, gap As Single, itemHeight As Single, defaultButtonWidth As Single) As SKSize
            Dim content As Single
            If itemCount <= 0 Then
                content = SanitizeLength(defaultButtonWidth)
            Else
                content = SanitizeLength(fixedWidth) + SanitizeLength(minimumFillWidth) + SanitizeLength(gap) * (itemCount - 1)
            End If
            Return New SKSize(content + SanitizeLength(horizontalPadding) * 2.0F, ResolveToolbarItemHeight(itemHeight) + SanitizeLength(verticalInset) * 2.0F)
        End Function

        Friend Shared Function ResolveToolbarMinimumSize(minimumFillWidth As Single, horizontalPadding As Single, verticalInset As Single, itemHeight As Single) As SKSize
            Return New SKSize(SanitizeLength(minimumFillWidth) + SanitizeLength(horizontalPadding) * 2.0F, ResolveToolbarItemHeight(itemHeight) + SanitizeLength(verticalInset) * 2.0F)
        End Function

        ''' <summary>
        ''' An invalid or non-positive height gives 32; others are kept within 20..64.
        ''' </summary>
        Friend Shared Function ResolveToolbarItemHeight(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return StandardControlHeight
            Return Math.Max(20.0F, Math.Min(64.0F, value))
        End Function

        Friend Shared Function CreateToolbarContentInset(horizontalPadding As Single, verticalInset As Single) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(SanitizeLength(horizontalPadding), SanitizeLength(verticalInset), SanitizeLength(horizontalPadding), SanitizeLength(verticalInset))
        End Function

        Friend Shared Function ResolveToolbarSeparatorDesiredSize() As SKSize
            Return New SKSize(9.0F, 24.0F)
        End Function

        Friend Shared Function ResolveToolbarSeparatorMinimumSize() As SKSize
            Return New SKSize(1.0F, 16.0F)
        End Function

        Friend Shared Function ResolveToolbarSeparatorMaximumSize() As SKSize
            Return New SKSize(9.0F, Single.PositiveInfinity)
        End Function

        Friend Shared Function ResolveToolbarSpacerDesiredSize() As SKSize
            Return New SKSize(16.0F, 24.0F)
        End Function

        Friend Shared Function ResolveToolbarSpacerMinimumSize() As SKSize
            Return SKSize.Empty
        End Function

        ''' <summary>
        ''' The header row (tab widths, at least 240 wide) over a 200 high page area.
        ''' </summary>
        Friend Shared Function ResolveTabsDesiredSize(tabsWidth As Single) As SKSize
            Return New SKSize(Math.Max(240.0F, SanitizeLength(tabsWidth)), 240.0F)
        End Function

        Friend Shared Function ResolveTabsMinimumSize() As SKSize
            Return New SKSize(160.0F, 120.0F)
        End Function

        Friend Shared Function ResolveTabsEmptyWidth() As Single
            Return 120.0F
        End Function

        Friend Shared Function ResolveTabsHorizontalPaddingWidth() As Single
            Return 16.0F
        End Function

        Friend Shared Function ResolveTabsItemGap() As Single
            Return 4.0F
        End Function

        ''' <summary>
        ''' The tab text plus 16 padding a side, at least 64.
        ''' </summary>
        Friend Shared Function ResolveTabsItemWidth(textWidth As Single) As Single
            Return Math.Max(64.0F, SanitizeLength(textWidth) + 32.0F)
        End Function

        ''' <summary>
        ''' The page area sits below the 40 high header row.
        ''' </summary>
        Friend Shared Function CreateTabsContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(0.0F, 40.0F, 0.0F, 0.0F)
        End Function

        Friend Shared Function CreateTabsVisualOverflowInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(FocusRingOverflow)
        End Function

        ''' <summary>
        ''' Only the header row is a touch target, so only the top grows, up to the touch target.
        ''' </summary>
        Friend Shared Function CreateTabsHitOverflowInset(preferredSize As SKSize, density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(0.0F, TouchShortfall(CreateTabsContentInset().Top, density), 0.0F, 0.0F)
        End Function

        ''' <summary>
        ''' A thin bar 6 wide, as tall as a finite available height or 240.
        ''' </summary>
        Friend Shared Function ResolveFileExplorerSplitterDesiredSize(availableSize As SKSize) As SKSize
            Dim height As Single = If(Single.IsNaN(availableSize.Height) OrElse Single.IsInfinity(availableSize.Height) OrElse availableSize.Height <= 0.0F, 240.0F, availableSize.Height)
            Return New SKSize(6.0F, height)
        End Function

        Friend Shared Function ResolveFileExplorerSplitterMinimumSize() As SKSize
            Return New SKSize(4.0F, 48.0F)
        End Function

        ''' <summary>
        ''' The splitter is dragged sideways, so only its width grows to the touch target.
        ''' </summary>
        Friend Shared Function CreateFileExplorerSplitterHitOverflowInset(preferredSize As SKSize, density As DRAVOLIOControlDensity) As DRAVOLIOLayoutInset
            Dim horizontal As Single = TouchShortfall(preferredSize.Width, density)
            Return New DRAVOLIOLayoutInset(horizontal, 0.0F, horizontal, 0.0F)
        End Function

        ''' <summary>
        ''' 420 wide (a finite available width within 320..560 instead), 132 high.
        ''' </summary>
        Friend Shared Function ResolveOperationProgressBoxDesiredSize(availableSize As SKSize) As SKSize
            Dim width As Single = 420.0F
            If Not Single.IsNaN(availableSize.Width) AndAlso Not Single.IsInfinity(availableSize.Width) AndAlso availableSize.Width > 0.0F Then
                width = Math.Max(320.0F, Math.Min(560.0F, availableSize.Width))
            End If
            Return New SKSize(width, 132.0F)
        End Function

        Friend Shared Function ResolveOperationProgressBoxMinimumSize() As SKSize
            Return New SKSize(260.0F, 96.0F)
        End Function

        Friend Shared Function CreateOperationProgressBoxContentInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(16.0F, 14.0F, 16.0F, 14.0F)
        End Function

        ''' <summary>
        ''' The card shadow falls mostly below the box.
        ''' </summary>
        Friend Shared Function CreateOperationProgressBoxVisualOverflowInset() As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(4.0F, 4.0F, 4.0F, 8.0F)
        End Function

        ''' <summary>
        ''' The track, with the label above or below it (VerticalBlock) or beside it
        ''' (HorizontalSide), inside the frame on every side.
        ''' </summary>
        Friend Shared Function ResolveProgressBarDesiredSize(trackWidth As Single, trackHeight As Single, labelAxis As DRAVOLIOProgressBarIntrinsicLabelAxis, labelGap As Single, labelExtent As Single, frameExtra As Single) As SKSize
            Return ResolveProgressBarSize(SanitizeLength(trackWidth), SanitizeLength(trackHeight), labelAxis, labelGap, labelExtent, frameExtra)
        End Function

        ''' <summary>
        ''' A 48 x 4 track with the same label and frame room as the desired size.
        ''' </summary>
        Friend Shared Function ResolveProgressBarMinimumSize(labelAxis As DRAVOLIOProgressBarIntrinsicLabelAxis, labelGap As Single, labelExtent As Single, frameExtra As Single) As SKSize
            Return ResolveProgressBarSize(48.0F, 4.0F, labelAxis, labelGap, labelExtent, frameExtra)
        End Function

        Friend Shared Function CreateProgressBarContentInset(frameExtra As Single) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(SanitizeLength(frameExtra))
        End Function

#End Region

        Private Shared Function ResolveProgressBarSize(trackWidth As Single, trackHeight As Single, labelAxis As DRAVOLIOProgressBarIntrinsicLabelAxis, labelGap As Single, labelExtent As Single, frameExtra As Single) As SKSize
            Dim frame As Single = SanitizeLength(frameExtra) * 2.0F
            Dim labelRoom As Single = SanitizeLength(labelGap) + SanitizeLength(labelExtent)
            Select Case labelAxis
                Case DRAVOLIOProgressBarIntrinsicLabelAxis.VerticalBlock
                    Return New SKSize(trackWidth + frame, trackHeight + labelRoom + frame)
                Case DRAVOLIOProgressBarIntrinsicLabelAxis.HorizontalSide
                    Return New SKSize(trackWidth + labelRoom + frame, trackHeight + frame)
                Case Else
                    Return New SKSize(trackWidth + frame, trackHeight + frame)
            End Select
        End Function

        ''' <summary>
        ''' Half of what the length lacks to reach the density's minimum touch target.
        ''' </summary>
        Private Shared Function TouchShortfall(length As Single, density As DRAVOLIOControlDensity) As Single
            Dim target As Single = DRAVOLIOLayoutDensityResolver.ResolveMinimumTouchTarget(density)
            Return Math.Max(0.0F, (target - SanitizeLength(length)) / 2.0F)
        End Function

        Private Shared Function ResolveAvailableLength(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse value < 0.0F Then
                Return If(Single.IsNaN(fallback) OrElse fallback < 0.0F, Single.PositiveInfinity, fallback)
            End If
            Return value
        End Function

        Private Shared Function FirstPositive(first As Single, second As Single, fallback As Single) As Single
            If first > 0.0F AndAlso Not Single.IsInfinity(first) Then Return first
            If second > 0.0F AndAlso Not Single.IsInfinity(second) Then Return second
            Return fallback
        End Function

    End Class

End Namespace
