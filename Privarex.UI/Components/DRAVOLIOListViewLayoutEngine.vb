' Turns a responsive layout profile and DIP sizes into pixel geometry for a list view, splits a
' content rectangle among its visible columns, and tracks multi-item selection by index. The
' layout plan comes only from Create; the theme overload resolves a profile and hands it to the
' profile overload, and the private constructor floors every value before storing it, so the plan
' is read-only afterwards. The column engine keeps no state: BuildColumnRects returns rectangles
' in visible-column order, and the two index helpers convert between positions in the full column
' list and that visible order. The selection state is mutable, and each operation reports whether
' anything changed. Callers pass the item count and an enabled predicate, and call
' NormalizeAfterItemsChanged after the items change so that stored indices stay in range.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

#Region "Layout Engine"

    ''' <summary>
    ''' Shared responsive geometry for ListView surfaces. It keeps row, tile, and
    ''' large-icon allocation decisions in one place, while platform styles still
    ''' own the final pixel placement.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewLayoutPlan
        ''' <summary>
        ''' Name-only size thresholds consumed by the shared responsive layout
        ''' resolver. Higher layers such as grids can reuse these names without
        ''' copying magic numbers from a listview implementation detail.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            360.0F,
            260.0F,
            280.0F,
            190.0F,
            190.0F,
            118.0F,
            112.0F,
            56.0F)

        ''' <summary>
        ''' Every length below is in device pixels, already multiplied by the profile's DpiScale,
        ''' which Dpi repeats for callers that need to scale their own values.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property GroupHeaderRowHeightPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property SurfacePaddingPx As Single

        ''' <summary>
        ''' Offsets and sizes inside one tile row, measured from the tile's own edges.
        ''' </summary>
        Friend ReadOnly Property TileRowHeightPx As Single
        Friend ReadOnly Property TileIconSizePx As Single
        Friend ReadOnly Property TileIconLeftPx As Single
        Friend ReadOnly Property TileTextGapPx As Single
        Friend ReadOnly Property TileTextTopPx As Single
        Friend ReadOnly Property TileSubTextTopPx As Single
        Friend ReadOnly Property TileBottomPadPx As Single

        ''' <summary>
        ''' Cell size and inner spacing for the large-icon view; the tile size is square as Create
        ''' builds it.
        ''' </summary>
        Friend ReadOnly Property LargeIconTileSizePx As SKSize
        Friend ReadOnly Property LargeIconTilePadPx As Single
        Friend ReadOnly Property LargeIconIconSizePx As Single
        Friend ReadOnly Property LargeIconTopPadPx As Single
        Friend ReadOnly Property LargeIconTextGapPx As Single
        Friend ReadOnly Property LargeIconTextHeightPx As Single
        Friend ReadOnly Property LargeIconTextSidePadPx As Single
        Friend ReadOnly Property LargeIconTextBottomPadPx As Single
        Friend ReadOnly Property LargeIconRadiusPx As Single

        ''' <summary>
        ''' ShowTileSecondaryText is False in both Collapsed and Minimal modes, while
        ''' ShowLargeIconText is False only in Collapsed.
        ''' </summary>
        Friend ReadOnly Property ShowTileSecondaryText As Boolean
        Friend ReadOnly Property ShowLargeIconText As Boolean
        Friend ReadOnly Property IsCollapsed As Boolean

        ''' <summary>
        ''' Stores the already-computed pixel values after flooring them, so consumers never see a
        ''' zero or negative height or size, or a negative offset.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        rowHeightPx As Single,
                        groupHeaderRowHeightPx As Single,
                        headerHeightPx As Single,
                        surfacePaddingPx As Single,
                        tileRowHeightPx As Single,
                        tileIconSizePx As Single,
                        tileIconLeftPx As Single,
                        tileTextGapPx As Single,
                        tileTextTopPx As Single,
                        tileSubTextTopPx As Single,
                        tileBottomPadPx As Single,
                        largeIconTileSizePx As SKSize,
                        largeIconTilePadPx As Single,
                        largeIconIconSizePx As Single,
                        largeIconTopPadPx As Single,
                        largeIconTextGapPx As Single,
                        largeIconTextHeightPx As Single,
                        largeIconTextSidePadPx As Single,
                        largeIconTextBottomPadPx As Single,
                        largeIconRadiusPx As Single,
                        showTileSecondaryText As Boolean,
                        showLargeIconText As Boolean)
            ' A missing profile is replaced by one resolved from an empty context, an empty size
            ' and the default size intent, using the same Thresholds, so ResponsiveProfile and Dpi
            ' always have a source.
            Dim normalizedProfile = If(profile,
                                       DRAVOLIOResponsiveLayoutResolver.
                                       FromLogicalSize(
                                       DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                       SKSize.Empty,
                                       DRAVOLIOSize.Default,
                                       Thresholds))
            Me.ResponsiveProfile = normalizedProfile
            Dpi = normalizedProfile.DpiScale
            ' Row and group-header heights are floored at 1 px, while header height and padding
            ' are floored at 0, because a header may be absent.
            Me.RowHeightPx = Math.Max(1.0F, rowHeightPx)
            Me.GroupHeaderRowHeightPx = Math.Max(1.0F, groupHeaderRowHeightPx)
            Me.HeaderHeightPx = Math.Max(0.0F, headerHeightPx)
            Me.SurfacePaddingPx = Math.Max(0.0F, surfacePaddingPx)

            ' A tile row is never shorter than a plain row, even if the caller passes a smaller
            ' value.
            Me.TileRowHeightPx = Math.Max(Me.RowHeightPx, tileRowHeightPx)
            Me.TileIconSizePx = Math.Max(1.0F, tileIconSizePx)
            Me.TileIconLeftPx = Math.Max(0.0F, tileIconLeftPx)
            Me.TileTextGapPx = Math.Max(0.0F, tileTextGapPx)
            Me.TileTextTopPx = Math.Max(0.0F, tileTextTopPx)
            Me.TileSubTextTopPx = Math.Max(0.0F, tileSubTextTopPx)
            Me.TileBottomPadPx = Math.Max(0.0F, tileBottomPadPx)

            ' Each dimension is floored separately, so a zero-width or empty size still yields a
            ' 1×1 cell.
            Me.LargeIconTileSizePx = New SKSize(
                Math.Max(1.0F, largeIconTileSizePx.Width),
                Math.Max(1.0F, largeIconTileSizePx.Height))
            Me.LargeIconTilePadPx = Math.Max(0.0F, largeIconTilePadPx)
            Me.LargeIconIconSizePx = Math.Max(1.0F, largeIconIconSizePx)
            Me.LargeIconTopPadPx = Math.Max(0.0F, largeIconTopPadPx)
            Me.LargeIconTextGapPx = Math.Max(0.0F, largeIconTextGapPx)
            Me.LargeIconTextHeightPx = Math.Max(0.0F, largeIconTextHeightPx)
            Me.LargeIconTextSidePadPx = Math.Max(0.0F, largeIconTextSidePadPx)
            Me.LargeIconTextBottomPadPx = Math.Max(0.0F, largeIconTextBottomPadPx)
            ' The corner radius is floored at 1 rather than 0, unlike the other paddings.
            Me.LargeIconRadiusPx = Math.Max(1.0F, largeIconRadiusPx)

            Me.ShowTileSecondaryText = showTileSecondaryText
            Me.ShowLargeIconText = showLargeIconText
            Me.IsCollapsed = normalizedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        ''' <summary>
        ''' Builds a ListView layout plan from the shared profile, theme chrome,
        ''' visible surface, and the size intent of the control.
        ''' </summary>
        Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                                      availableBoundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize,
                                      viewMode As DRAVOLIOListViewMode,
                                      rowHeightDip As Single,
                                      headerHeightDip As Single,
                                      iconSizeDip As Single) As DRAVOLIOListViewLayoutPlan
            ' Resolves the profile from the theme context, the visible bounds and the size intent
            ' against the shared Thresholds, then lets the profile overload do all geometry.
            Dim profile = DRAVOLIOResponsiveLayoutResolver.
                FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds)
            Return Create(profile, viewMode, rowHeightDip, headerHeightDip, iconSizeDip)
        End Function

        ''' <summary>
        ''' Allocates row, header, tile, and large-icon geometry from the resolved
        ''' responsive profile. View-mode compatibility continues to sit here so
        ''' callers can delegate the full responsive geometry contract.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile,
                                      viewMode As DRAVOLIOListViewMode,
                                      rowHeightDip As Single,
                                      headerHeightDip As Single,
                                      iconSizeDip As Single) As DRAVOLIOListViewLayoutPlan
            ' The same fallback as the constructor, so a null profile behaves identically on both
            ' paths.
            Dim normalizedProfile = If(profile,
                                       DRAVOLIOResponsiveLayoutResolver.
                                       FromLogicalSize(
                                       DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                       SKSize.Empty,
                                       DRAVOLIOSize.Default,
                                       Thresholds))
            ' Each scale is bounded to its own range, and a NaN, infinite or non-positive scale
            ' becomes the neutral 1. For example, a ContentScale of 1.5 becomes 1.28, and 0.4
            ' becomes 0.62.
            Dim contentScale = ClampScale(normalizedProfile.ContentScale, 0.62F, 1.28F)
            Dim chromeScale = ClampScale(normalizedProfile.ChromeScale, 0.62F, 1.24F)
            Dim gapScale = ClampScale(normalizedProfile.GapScale, 0.55F, 1.2F)

            ' Collapsed mode caps the scales further: a content scale of 1.0 drops to 0.68 and a
            ' gap scale of 1.0 drops to 0.6.
            If normalizedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                contentScale = Math.Min(contentScale, 0.68F)
                chromeScale = Math.Min(chromeScale, 0.68F)
                gapScale = Math.Min(gapScale, 0.6F)
            End If

            ' The row height is at least 28 DIP before scaling and 28 DIP-equivalent after it.
            ' With rowHeightDip 32, DpiScale 1.5 and contentScale 0.8, the result is 38.4, which
            ' rises to 42.
            Dim rowHeight = Math.Max(28.0F, SanitizeLength(rowHeightDip))
            Dim rowHeightPx = Math.Max(28.0F * normalizedProfile.DpiScale,
                                       rowHeight * normalizedProfile.DpiScale * contentScale)
            ' Group headers use a fixed 30 DIP scaled by chromeScale. The 28-DIP floor takes over
            ' once chromeScale falls below about 0.933.
            Dim groupHeaderRowHeightPx = Math.Max(28.0F * normalizedProfile.DpiScale,
                                                  30.0F * normalizedProfile.DpiScale * chromeScale)
            ' The column header exists only in Details view outside Collapsed mode; every other
            ' case leaves it at 0.
            Dim headerHeightPx As Single = 0
            If viewMode = DRAVOLIOListViewMode.Details AndAlso
                    normalizedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed Then
                ' A NaN or negative headerHeightDip sanitizes to 0, so the 20-DIP chrome-scaled
                ' minimum applies instead.
                headerHeightPx = Math.Max(20.0F * normalizedProfile.DpiScale * chromeScale,
                                          SanitizeLength(headerHeightDip) * normalizedProfile.DpiScale * chromeScale)
                ' The Minimal cap of 24 DIP is not multiplied by chromeScale. For example,
                ' headerHeightDip 32 at DpiScale 1 and chromeScale 1 gives 32, which is cut to 24.
                If normalizedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal Then
                    headerHeightPx = Math.Min(headerHeightPx, 24.0F * normalizedProfile.DpiScale)
                End If
            End If
            Dim surfacePaddingPx = 8.0F * normalizedProfile.DpiScale * chromeScale

            ' A tile row is the taller of the plain row and 68 DIP scaled by content.
            Dim tileRowHeightPx = Math.Max(rowHeightPx,
                                           68.0F * normalizedProfile.DpiScale * contentScale)
            ' Icon requests below 44 DIP are raised to 44. With iconSizeDip 32, DpiScale 2 and
            ' contentScale 1, the tile icon is 88 px.
            Dim iconSize = Math.Max(44.0F, SanitizeLength(iconSizeDip))
            Dim tileIconSizePx = Math.Max(12.0F * normalizedProfile.DpiScale,
                                          iconSize * normalizedProfile.DpiScale * contentScale)
            ' Large-icon cells start from 104 DIP scaled by content, then are clamped between a
            ' minimum that depends on the mode (48 Collapsed, 58 Minimal, 72 otherwise) and an
            ' unscaled 124.8 DIP maximum. At DpiScale 1, contentScale 0.62 gives 64.48, which
            ' rises to 72, and 1.28 gives 133.12, which falls to 124.8.
            Dim largeIconTileWidthPx = 104.0F * normalizedProfile.DpiScale * contentScale
            Dim largeIconTileHeightPx = 104.0F * normalizedProfile.DpiScale * contentScale
            Dim largeIconMinTilePx = If(normalizedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 48.0F,
                                    If(normalizedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal, 58.0F,
                                    72.0F)) * normalizedProfile.DpiScale
            Dim largeIconMaxTilePx = 104.0F * normalizedProfile.DpiScale * 1.2F
            largeIconTileWidthPx = Clamp(largeIconTileWidthPx, largeIconMinTilePx, largeIconMaxTilePx)
            largeIconTileHeightPx = Clamp(largeIconTileHeightPx, largeIconMinTilePx, largeIconMaxTilePx)

            ' The remaining arguments follow the constructor order. Spacing between elements
            ' scales by gapScale (tile icon left 12, text gap 10, large-icon pad 4, text gap 2,
            ' text side pad 8). Padding around chrome scales by chromeScale (text top 8, subtext
            ' top 30, bottom pad 6, large top pad 5, text bottom pad 4, radius 8). Icon and text
            ' sizes scale by contentScale (icon 64, text height 20).
            Return New DRAVOLIOListViewLayoutPlan(
                normalizedProfile,
                rowHeightPx,
                groupHeaderRowHeightPx,
                headerHeightPx,
                surfacePaddingPx,
                tileRowHeightPx,
                tileIconSizePx,
                12.0F * normalizedProfile.DpiScale * gapScale,
                10.0F * normalizedProfile.DpiScale * gapScale,
                8.0F * normalizedProfile.DpiScale * chromeScale,
                30.0F * normalizedProfile.DpiScale * chromeScale,
                6.0F * normalizedProfile.DpiScale * chromeScale,
                New SKSize(largeIconTileWidthPx, largeIconTileHeightPx),
                4.0F * normalizedProfile.DpiScale * gapScale,
                64.0F * normalizedProfile.DpiScale * contentScale,
                5.0F * normalizedProfile.DpiScale * chromeScale,
                2.0F * normalizedProfile.DpiScale * gapScale,
                20.0F * normalizedProfile.DpiScale * contentScale,
                8.0F * normalizedProfile.DpiScale * gapScale,
                4.0F * normalizedProfile.DpiScale * chromeScale,
                8.0F * normalizedProfile.DpiScale * chromeScale,
                normalizedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso
                    normalizedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal,
                normalizedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed)
        End Function

        ''' <summary>
        ''' NaN, infinite and negative lengths become 0. Each caller then applies its own minimum
        ''' (28, 44 or a 20-DIP header), so bad input falls back to that minimum.
        ''' </summary>
        Private Shared Function SanitizeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse
                    Single.IsInfinity(value) OrElse
                    value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' An invalid scale returns 1 rather than the lower bound, so a garbage profile value lays
        ''' out at normal size instead of the smallest size.
        ''' </summary>
        Private Shared Function ClampScale(value As Single,
                                           minValue As Single,
                                           maxValue As Single) As Single
            If Single.IsNaN(value) OrElse
                    Single.IsInfinity(value) OrElse
                    value <= 0.0F Then
                Return 1.0F
            End If

            Return Clamp(value, minValue, maxValue)
        End Function

        ''' <summary>
        ''' The lower bound is tested first. Every call in this class passes a minimum that does not
        ''' exceed its maximum.
        ''' </summary>
        Private Shared Function Clamp(value As Single,
                                      minValue As Single,
                                      maxValue As Single) As Single
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Shared column-rect allocation used by Details mode, group previews, and
    ''' placement metadata. The rect owner remains component-specific, while the
    ''' grow/shrink policy is no longer copied between paint and interaction code.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewColumnLayoutEngine
        ''' <summary>
        ''' Only shared members exist, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds left-to-right logical column rectangles for the visible content
        ''' width. Preferred column widths win first; width then shrinks
        ''' proportionally, or excess space is distributed by fill weight.
        ''' </summary>
        Friend Shared Function BuildColumnRects(contentRect As SKRect,
                                                columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                                dpi As Single) As List(Of SKRect)
            ' A content width of 1 px or less yields an empty list, so callers must handle having
            ' no rects.
            Dim rects As New List(Of SKRect)
            If contentRect.Width <= 1 Then Return rects
            ' With no column definitions, the whole content area becomes one cell.
            If columns Is Nothing OrElse columns.Count <= 0 Then
                rects.Add(contentRect)
                Return rects
            End If

            ' Null and hidden columns are skipped; index i in the lists below is a visible index,
            ' not a position in the columns argument.
            Dim visibleColumns As New List(Of DRAVOLIOListViewColumn)()
            For Each column In columns
                If column Is Nothing OrElse Not column.Visible Then Continue For
                visibleColumns.Add(column)
            Next

            ' When every column is hidden, the result is the same single full-width cell.
            If visibleColumns.Count <= 0 Then
                rects.Add(contentRect)
                Return rects
            End If

            ' A missing or invalid dpi falls back to 1 so widths stay finite.
            Dim scale = dpi
            If scale <= 0 OrElse Single.IsNaN(scale) OrElse Single.IsInfinity(scale) Then scale = 1
            Dim width = Math.Max(0.0F, contentRect.Width)
            ' The starting width of each column is its MinWidthDip in pixels, floored at 1;
            ' WidthDip only matters later, when there is spare room.
            Dim preferredWidths(visibleColumns.Count - 1) As Single
            Dim preferredTotal As Single = 0

            For i = 0 To visibleColumns.Count - 1
                preferredWidths(i) = Math.Max(1.0F, visibleColumns(i).MinWidthDip * scale)
                preferredTotal += preferredWidths(i)
            Next

            ' When the minimums do not fit, every column shrinks by the same ratio. For example, a
            ' width of 300 and minimums of 200 and 200 give a ratio of 0.75, so each column is
            ' 150.
            If preferredTotal > width AndAlso preferredTotal > 0.0F Then
                Dim shrink = width / preferredTotal
                Dim x = contentRect.Left
                For i = 0 To visibleColumns.Count - 1
                    Dim cellWidth = Math.Max(1.0F, preferredWidths(i) * shrink)
                    ' The last column takes whatever remains up to the right edge, so rounding and
                    ' the 1-px floors never leave a gap or overshoot on the final cell.
                    If i = visibleColumns.Count - 1 Then
                        cellWidth = Math.Max(0.0F, contentRect.Right - x)
                    End If

                    rects.Add(New SKRect(x, contentRect.Top, x + cellWidth, contentRect.Bottom))
                    x += cellWidth
                Next

                Return rects
            End If

            ' Space left after all minimums are met, shared out in two phases below.
            Dim extra = Math.Max(0.0F, width - preferredTotal)
            Dim growthWidths(visibleColumns.Count - 1) As Single
            Dim growthUnits As Single = 0.0F

            ' Phase one covers only columns without a fill weight: each may grow from its minimum
            ' toward its configured width, the larger of MinWidthDip and WidthDip. Fill columns
            ' keep a growth of 0 here.
            For i = 0 To visibleColumns.Count - 1
                Dim column = visibleColumns(i)
                If column.FillWeight > 0.0F Then Continue For
                Dim configuredWidth = Math.Max(column.MinWidthDip, column.WidthDip) * scale
                Dim growth = Math.Max(0.0F, configuredWidth - preferredWidths(i))
                growthWidths(i) = growth
                growthUnits += growth
            Next

            ' If the extra space is less than the total growth wanted, every column gets the same
            ' fraction of its growth. For example, extra 60 against growths of 40 and 80 gives a
            ' factor of 0.5, adding 20 and 40. Extra 200 covers both growths fully and leaves 80
            ' for phase two.
            If growthUnits > 0.0F AndAlso extra > 0.0F Then
                Dim consumedExtra = Math.Min(extra, growthUnits)
                Dim growthScale = consumedExtra / growthUnits
                For i = 0 To visibleColumns.Count - 1
                    preferredWidths(i) += growthWidths(i) * growthScale
                Next

                extra -= consumedExtra
            End If

            ' Phase two splits what is left by fill weight. For example, 80 px with weights 1 and
            ' 3 adds 20 and 60. With no fill columns, the leftover stays unused and the columns
            ' end short of the right edge.
            If extra > 0.0F Then
                Dim fillTotal As Single = 0.0F
                For Each column In visibleColumns
                    If column.FillWeight > 0.0F Then fillTotal += column.FillWeight
                Next

                If fillTotal > 0.0F Then
                    For i = 0 To visibleColumns.Count - 1
                        Dim column = visibleColumns(i)
                        If column.FillWeight <= 0.0F Then Continue For
                        preferredWidths(i) += extra * (column.FillWeight / fillTotal)
                    Next
                End If
            End If

            ' Columns are placed left to right, each clipped at the right edge. The loop stops
            ' once the edge is reached, so the list can hold fewer rects than there are visible
            ' columns.
            Dim x2 = contentRect.Left
            For i = 0 To visibleColumns.Count - 1
                Dim cellWidth = Math.Max(1.0F, preferredWidths(i))
                If x2 + cellWidth > contentRect.Right Then
                    cellWidth = Math.Max(0.0F, contentRect.Right - x2)
                End If

                rects.Add(New SKRect(x2, contentRect.Top, x2 + cellWidth, contentRect.Bottom))
                x2 += cellWidth
                If x2 >= contentRect.Right Then Exit For
            Next

            Return rects
        End Function

        ''' <summary>
        ''' Converts a position in the full column list to its position among visible columns. It
        ''' returns -1 for an out-of-range index or a null or hidden column. The result can still
        ''' exceed the number of rects BuildColumnRects returned.
        ''' </summary>
        Friend Shared Function GetVisibleColumnIndex(columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                                     actualColumnIndex As Integer) As Integer
            If columns Is Nothing Then Return -1
            If actualColumnIndex < 0 OrElse actualColumnIndex >= columns.Count Then Return -1
            Dim visibleIndex As Integer = -1

            For i = 0 To columns.Count - 1
                Dim column = columns(i)
                If column Is Nothing OrElse Not column.Visible Then Continue For
                visibleIndex += 1
                If i = actualColumnIndex Then Return visibleIndex
            Next

            Return -1
        End Function

        ''' <summary>
        ''' The inverse of GetVisibleColumnIndex. It returns -1 when visibleIndex is negative or
        ''' greater than or equal to the number of visible columns.
        ''' </summary>
        Friend Shared Function GetActualColumnIndexFromVisibleIndex(
                                                              columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                                              visibleIndex As Integer) As Integer
            If columns Is Nothing Then Return -1
            If visibleIndex < 0 Then Return -1
            Dim current As Integer = -1

            For i = 0 To columns.Count - 1
                Dim column = columns(i)
                If column Is Nothing OrElse Not column.Visible Then Continue For
                current += 1
                If current = visibleIndex Then Return i
            Next

            Return -1
        End Function
    End Class

    ''' <summary>
    ''' Shared selection transaction state used by list-like controls. It owns
    ''' primary/anchor indices and selected item indices so component-specific
    ''' selection code does not repeat the same multi-select mechanics.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewSelectionState
        ''' <summary>
        ''' Holds item positions, not item objects, and has no order, so places that need one index
        ''' to stand for the selection use the largest index.
        ''' </summary>
        Private ReadOnly _selected As New HashSet(Of Integer)()

        ''' <summary>
        ''' PrimaryIndex is the index last acted on, and AnchorIndex is the fixed end of a range
        ''' selection; -1 means none. The methods write the backing fields directly because the
        ''' properties are read-only.
        ''' </summary>
        Friend ReadOnly Property PrimaryIndex As Integer = -1
        Friend ReadOnly Property AnchorIndex As Integer = -1
        ''' <summary>
        ''' Returns the internal set itself rather than a copy, so callers see later changes through
        ''' it.
        ''' </summary>
        Friend ReadOnly Property SelectedIndices As IReadOnlyCollection(Of Integer)
            Get
                Return _selected
            End Get
        End Property

        Friend Function IsSelected(index As Integer) As Boolean
            Return _selected.Contains(index)
        End Function

        ''' <summary>
        ''' Returns False when there was nothing to clear, so callers can skip repainting or raising
        ''' change events.
        ''' </summary>
        Friend Function Clear() As Boolean
            If _selected.Count = 0 AndAlso _PrimaryIndex = -1 AndAlso _AnchorIndex = -1 Then
                Return False
            End If

            _selected.Clear()
            _PrimaryIndex = -1
            _AnchorIndex = -1
            Return True
        End Function

        ''' <summary>
        ''' An index at or past the end is clamped to the last item (itemCount 5, index 9 selects
        ''' 4). A negative index, an empty list or a disabled target clears the whole selection.
        ''' isEnabled is invoked without a null check.
        ''' </summary>
        Friend Function SetSingle(index As Integer,
                                  itemCount As Integer,
                                  isEnabled As Func(Of Integer, Boolean)) As Boolean
            Dim value = NormalizeIndex(index, itemCount)
            If value < 0 OrElse Not isEnabled(value) Then
                Return Clear()
            End If

            ' Already the sole selection with the same primary and anchor, so nothing changed.
            If _selected.Count = 1 AndAlso
                    _selected.Contains(value) AndAlso
                    _PrimaryIndex = value AndAlso
                    _AnchorIndex = value Then
                Return False
            End If

            _selected.Clear()
            _selected.Add(value)
            _PrimaryIndex = value
            _AnchorIndex = value
            Return True
        End Function

        ''' <summary>
        ''' Unlike SetSingle, an invalid or disabled target leaves the selection untouched and
        ''' returns False.
        ''' </summary>
        Friend Function Toggle(index As Integer,
                               itemCount As Integer,
                               isEnabled As Func(Of Integer, Boolean)) As Boolean
            Dim value = NormalizeIndex(index, itemCount)
            If value < 0 OrElse Not isEnabled(value) Then Return False

            ' When the removed item was the primary, the largest remaining index becomes primary,
            ' and the anchor follows it if the anchor was also lost. For example, with {2,5,7},
            ' primary 7 and anchor 7, toggling 7 leaves {2,5} with both set to 5.
            If _selected.Contains(value) Then
                _selected.Remove(value)
                If _selected.Count = 0 Then
                    _PrimaryIndex = -1
                    _AnchorIndex = -1
                Else
                    If _PrimaryIndex = value OrElse
                            _PrimaryIndex < 0 OrElse
                            Not _selected.Contains(_PrimaryIndex) Then
                        _PrimaryIndex = _selected.Max()
                    End If

                    If _AnchorIndex = value OrElse
                            _AnchorIndex < 0 OrElse
                            Not _selected.Contains(_AnchorIndex) Then
                        _AnchorIndex = _PrimaryIndex
                    End If
                End If
            Else
                ' An added item becomes both primary and anchor, so a following SelectRange starts
                ' from it.
                _selected.Add(value)
                _PrimaryIndex = value
                _AnchorIndex = value
            End If

            Return True
        End Function

        ''' <summary>
        ''' Replaces the selection with the enabled items from the anchor to the target, inclusive.
        ''' The anchor stays put and the target becomes primary. For example, anchor 2, target 6 and
        ''' a disabled item 4 give {2,3,5,6}.
        ''' </summary>
        Friend Function SelectRange(toIndex As Integer,
                                    itemCount As Integer,
                                    isEnabled As Func(Of Integer, Boolean)) As Boolean
            Dim value = NormalizeIndex(toIndex, itemCount)
            If value < 0 OrElse Not isEnabled(value) Then Return False
            ' A missing, out-of-range or disabled anchor turns the call into a single selection,
            ' which also sets a new anchor.
            If _AnchorIndex < 0 OrElse _AnchorIndex >= itemCount OrElse Not isEnabled(_AnchorIndex) Then
                Return SetSingle(value, itemCount, isEnabled)
            End If

            Dim minIndex = Math.Min(_AnchorIndex, value)
            Dim maxIndex = Math.Max(_AnchorIndex, value)
            Dim selection As New HashSet(Of Integer)()
            For i = minIndex To maxIndex
                If isEnabled(i) Then selection.Add(i)
            Next

            ' Compared before the set is rebuilt; a change of primary alone still counts as a
            ' change.
            Dim changed = Not _selected.SetEquals(selection) OrElse _PrimaryIndex <> value

            _selected.Clear()
            For Each item In selection
                _selected.Add(item)
            Next
            _PrimaryIndex = value

            Return changed
        End Function

        ''' <summary>
        ''' Selects every enabled item and makes the highest one both primary and anchor; it clears
        ''' when the count is zero or nothing is enabled.
        ''' </summary>
        Friend Function SelectAllEnabled(itemCount As Integer,
                                         isEnabled As Func(Of Integer, Boolean)) As Boolean
            If itemCount <= 0 Then Return Clear()

            Dim selection As New HashSet(Of Integer)()
            For i = 0 To itemCount - 1
                If isEnabled(i) Then selection.Add(i)
            Next

            If selection.Count = 0 Then Return Clear()

            Dim primary = selection.Max()
            Dim anchor = primary
            If _selected.SetEquals(selection) AndAlso
                    _PrimaryIndex = primary AndAlso
                    _AnchorIndex = anchor Then
                Return False
            End If

            _selected.Clear()
            For Each item In selection
                _selected.Add(item)
            Next
            _PrimaryIndex = primary
            _AnchorIndex = anchor
            Return True
        End Function

        ''' <summary>
        ''' Drops indices that are now out of range or disabled, but does not shift the remaining
        ''' indices to follow inserts or removals. For example, shrinking from 10 to 6 items with
        ''' {3,7,9} and primary 9 leaves {3} with primary 3. This is the only method here that
        ''' accepts a null isEnabled.
        ''' </summary>
        Friend Function NormalizeAfterItemsChanged(itemCount As Integer,
                                                   isEnabled As Func(Of Integer, Boolean)) As Boolean
            Dim oldPrimary = _PrimaryIndex
            Dim oldAnchor = _AnchorIndex
            Dim oldSelection As New HashSet(Of Integer)(_selected)
            Dim selection As New HashSet(Of Integer)()

            For Each index In _selected
                If index < 0 OrElse index >= itemCount Then Continue For
                If isEnabled IsNot Nothing AndAlso Not isEnabled(index) Then Continue For
                selection.Add(index)
            Next

            _selected.Clear()
            For Each item In selection
                _selected.Add(item)
            Next

            ' A lost primary falls back to the largest surviving index, or -1 when nothing
            ' survives.
            If _PrimaryIndex < 0 OrElse
                    _PrimaryIndex >= itemCount OrElse
                    Not _selected.Contains(_PrimaryIndex) Then
                _PrimaryIndex = If(_selected.Count > 0, _selected.Max(), -1)
            End If

            ' A lost or unset anchor takes the primary's value, so after this call the anchor is
            ' -1 only when the selection is empty.
            If _AnchorIndex < 0 OrElse
                    _AnchorIndex >= itemCount OrElse
                    (_AnchorIndex >= 0 AndAlso Not _selected.Contains(_AnchorIndex)) Then
                _AnchorIndex = _PrimaryIndex
            End If

            ' Reports a change if the primary, the anchor or the set's contents differ from the
            ' snapshot taken on entry.
            Return oldPrimary <> _PrimaryIndex OrElse
                oldAnchor <> _AnchorIndex OrElse
                Not oldSelection.SetEquals(_selected)
        End Function

        ''' <summary>
        ''' Negative indices and empty lists give -1, while indices past the end clamp to the last
        ''' item rather than being rejected.
        ''' </summary>
        Private Shared Function NormalizeIndex(index As Integer,
                                               itemCount As Integer) As Integer
            If itemCount <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= itemCount Then Return itemCount - 1
            Return index
        End Function
    End Class

#End Region

End Namespace
