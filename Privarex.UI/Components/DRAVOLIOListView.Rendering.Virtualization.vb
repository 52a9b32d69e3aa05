' Draws the list view's column header and its visible item rows for the Tiles and LargeIcon modes,
' and works out the scroll content height that virtualization needs. DrawHeader paints the header
' band and caches the per-column rectangles. DrawColumnResizeCue then reads that cache, so the
' header must be drawn first in the same pass. For the rows, ResolveViewContentHeight builds a
' realization plan through the _virtualization coordinator and stores it in
' _lastVirtualizationPlan. The Ensure* helpers reuse that plan, and the Draw*Items methods turn
' each requested item's content offset into screen space by subtracting the current scroll offset.
Imports SkiaSharp
Imports Privarex.UI.Controls

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOListView
        Inherits DRAVOLIOControlBase
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract,
               Privarex.UI.Layout.IMASScrollContentSizeContract,
               Privarex.UI.Composition.IMASLayoutParticipant,
               Privarex.UI.Controls.IMASControlRuntimeServicesConsumer

#Region "Fields"

#End Region

#Region "Rendering - Header"

        ''' <summary>
        ''' Paints the header background, the bottom hairline, the column dividers, the column
        ''' captions and an optional sort arrow, all inside _lastHeaderRectPx. It rebuilds and
        ''' caches the column rectangles that the resize cue and other header code read later.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                               dpi As Single)
            ' A collapsed header or an empty column list means there is nothing to paint, and the
            ' cached column rectangles keep their previous value.
            If _lastHeaderRectPx.Width <= 1.0F OrElse _lastHeaderRectPx.Height <= 1.0F Then Return
            If _columns.Count <= 0 Then Return

            Dim theme As Privarex.UI.Theming.IMASAppTheme = ctx.Theme
            ' Without a theme that has a List family, no header colours can be resolved, so
            ' nothing is drawn at all.
            If theme Is Nothing OrElse Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing Then Return

            Dim headerTop As SKColor = Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List.Surface.SurfaceTop
            Dim headerMid As SKColor = Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List.Surface.SurfaceMid
            ' Blends about a third of the way from the top surface colour toward the mid colour,
            ' so the header sits slightly apart from the rows.
            Dim fill As SKColor = Privarex.UI.Values.ColorMath.Mix(headerTop, headerMid, 0.34F)
            Dim border As SKColor = Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List.Surface.BorderHairline
            Dim textColor As SKColor = ctx.TextColorTheme.PrimaryText

            ' Alpha 102 of 255 keeps the fill about 40% opaque, so the background behind it still
            ' shows through.
            Using fillPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = fill.WithAlpha(102)
        }
                canvas.DrawRect(_lastHeaderRectPx, fillPaint)
            End Using

            Using strokePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = border.WithAlpha(92)
        }
                ' Snapping the Y coordinate to a half pixel centres a 1px stroke on a pixel row,
                ' so the line stays sharp and does not blur across two rows.
                canvas.DrawLine(
                _lastHeaderRectPx.Left,
                Privarex.UI.General.PixelSnap.SnapHalf(_lastHeaderRectPx.Bottom),
                _lastHeaderRectPx.Right,
                Privarex.UI.General.PixelSnap.SnapHalf(_lastHeaderRectPx.Bottom),
                strokePaint)
            End Using

            ' The rectangles are cached before DrawColumnResizeCue runs at the end of this method,
            ' because the cue reads _lastHeaderColumnRectsPx to find where the divider is.
            Dim headerColumnRects As List(Of SKRect) = BuildColumnRects(_lastHeaderRectPx, dpi)
            _lastHeaderColumnRectsPx = headerColumnRects

            For visibleColumnIndex As Integer = 0 To headerColumnRects.Count - 1
                Dim columnRect As SKRect = headerColumnRects(visibleColumnIndex)

                ' Dividers sit on the left edge of every column except the first and are inset 4
                ' dip at the top and bottom. They use a much fainter alpha (34) than the bottom
                ' hairline.
                If visibleColumnIndex > 0 Then
                    Using dividerPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = border.WithAlpha(34)
                }
                        canvas.DrawLine(
                        Privarex.UI.General.PixelSnap.SnapHalf(columnRect.Left),
                        _lastHeaderRectPx.Top + 4.0F * dpi,
                        Privarex.UI.General.PixelSnap.SnapHalf(columnRect.Left),
                        _lastHeaderRectPx.Bottom - 4.0F * dpi,
                        dividerPaint)
                    End Using
                End If

                ' The loop works in visible order, while text and sort state are keyed by the
                ' actual column index, so each position is mapped back. A mapping that falls
                ' outside _columns skips the caption but still keeps the divider drawn above.
                Dim actualColumnIndex As Integer = GetActualColumnIndexFromVisibleIndex(visibleColumnIndex)
                If actualColumnIndex < 0 OrElse actualColumnIndex >= _columns.Count Then
                    Continue For
                End If

                ' A column shows an arrow only when it is the sort column and a direction is set.
                ' Its text rect then gives up 14 dip on the right for the arrow. For example, a
                ' 100px column at dpi 1 gets text from +10 to 100-8-14, which is 68px wide.
                Dim hasSortArrow As Boolean = actualColumnIndex = _sortColumnIndex AndAlso _sortDirection <> DRAVOLIOListViewSortDirection.None
                Dim reservedLeadingTextPadding As Single = If(hasSortArrow, 14.0F * dpi, 0.0F)
                Dim rect As New SKRect(columnRect.Left + 10.0F * dpi,
                                   columnRect.Top,
                               columnRect.Right - 8.0F * dpi - reservedLeadingTextPadding,
                               columnRect.Bottom)

                ' A Nothing caption is drawn as an empty string, so columns without text still go
                ' through the normal text path.
                Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                If(_columns(actualColumnIndex).Text, String.Empty),
                rect,
                dpi,
                Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Meta,
                textColor,
                Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

                If hasSortArrow Then
                    ' The arrow occupies a 10 dip wide strip that ends 6 dip before the column's
                    ' right edge. This strip falls inside the space reserved above, so it does not
                    ' overlap the caption.
                    Dim arrowRect As New SKRect(
                    columnRect.Right - 16.0F * dpi,
                    columnRect.Top,
                    columnRect.Right - 6.0F * dpi,
                    columnRect.Bottom)

                    DrawSortArrow(canvas, arrowRect, dpi, textColor, _sortDirection)
                End If
            Next

            DrawColumnResizeCue(canvas, ctx, dpi)
        End Sub

        ''' <summary>
        ''' Fills a small isosceles triangle centred in rect. The apex points up for Ascending and
        ''' down for any other direction that is not None. Its size scales with dpi but never goes
        ''' below 5x4 px. At dpi 2, for example, it is 12px wide and 10px tall.
        ''' </summary>
        Private Shared Sub DrawSortArrow(canvas As SKCanvas,
                                         rect As SKRect,
                                         dpi As Single,
                                         color As SKColor,
                                         direction As DRAVOLIOListViewSortDirection)
            If canvas Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            If direction = DRAVOLIOListViewSortDirection.None Then Return

            Dim cx As Single = rect.MidX
            Dim cy As Single = rect.MidY
            Dim w As Single = Math.Max(5.0F, 6.0F * dpi)
            Dim h As Single = Math.Max(4.0F, 5.0F * dpi)

            Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = color.WithAlpha(190)
        }
                Using path As New SKPath()
                    If direction = DRAVOLIOListViewSortDirection.Ascending Then
                        path.MoveTo(cx, cy - h * 0.5F)
                        path.LineTo(cx - w * 0.5F, cy + h * 0.5F)
                        path.LineTo(cx + w * 0.5F, cy + h * 0.5F)
                    Else
                        path.MoveTo(cx - w * 0.5F, cy - h * 0.5F)
                        path.LineTo(cx + w * 0.5F, cy - h * 0.5F)
                        path.LineTo(cx, cy + h * 0.5F)
                    End If

                    path.Close()
                    canvas.DrawPath(path, paint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws a brand-tinted vertical line on the right edge of the column being resized, or
        ''' else the one under the pointer. It locates that edge through the rectangles DrawHeader
        ''' cached in this pass.
        ''' </summary>
        Private Sub DrawColumnResizeCue(canvas As SKCanvas,
                                        ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                        dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If _lastHeaderRectPx.Width <= 1.0F OrElse _lastHeaderRectPx.Height <= 1.0F Then Return
            ' No hovered divider and no active drag means no cue to show.
            If _columnResize.HoverColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then Return

            ' An active drag takes priority over hover, so the cue follows the column being
            ' resized even when the pointer moves over another divider.
            Dim actualIndex As Integer = If(_columnResize.IsDragging, _columnResize.DragColumnIndex, _columnResize.HoverColumnIndex)
            If actualIndex < 0 Then Return

            Dim visibleIndex As Integer = GetVisibleColumnIndex(actualIndex)
            ' The actual index is turned back into a visible position. A hidden column, or one
            ' past the cached rectangles, produces no cue.
            If visibleIndex < 0 OrElse visibleIndex >= _lastHeaderColumnRectsPx.Count Then Return

            Dim colRect As SKRect = _lastHeaderColumnRectsPx(visibleIndex)
            Dim dividerX As Single = Privarex.UI.General.PixelSnap.SnapHalf(colRect.Right)

            Using linePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand.BrandPrimarySoft.WithAlpha(130)
        }
                canvas.DrawLine(
            dividerX,
            _lastHeaderRectPx.Top + 4.0F * dpi,
            dividerX,
            _lastHeaderRectPx.Bottom - 4.0F * dpi,
            linePaint)
            End Using
        End Sub

#End Region

#Region "Rendering - Virtualization"

        ''' <summary>
        ''' Returns the total scrollable content height in pixels for the current view mode and
        ''' refreshes the realization plan as a side effect. Tiles, Details and List use the shared
        ''' linear planner, which stores the plan itself. LargeIcon stores the plan returned by its
        ''' own planner. Any other mode multiplies the item count by the height of row 0.
        ''' </summary>
        Private Function ResolveViewContentHeight(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                  dpi As Single) As Single
            ' An empty list clears the cached plan, so later Ensure* calls start from scratch once
            ' items arrive.
            If _items.Count <= 0 Then
                _lastVirtualizationPlan = Nothing
                Return 0.0F
            End If

            Select Case _viewMode
                Case DRAVOLIOListViewMode.Tiles
                    Return RefreshListViewVirtualizationPlan(ctx, dpi)

                Case DRAVOLIOListViewMode.Details, DRAVOLIOListViewMode.List
                    Return RefreshListViewVirtualizationPlan(ctx, dpi)

                Case DRAVOLIOListViewMode.LargeIcon
                    _lastVirtualizationPlan = RefreshLargeIconVirtualizationPlan(ctx, dpi)
                    If _lastVirtualizationPlan Is Nothing Then Return 0.0F
                    Return _lastVirtualizationPlan.TotalExtentPx

                Case Else
                    ' Assumes uniform rows. For example, 50 items with a first-row height of 24px
                    ' give 1200px.
                    Return _items.Count * ResolveItemRowHeightPx(0, dpi)
            End Select
        End Function

        Private Function IsSharedLinearVirtualizationMode() As Boolean
            Return DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(_viewMode)
        End Function

        ''' <summary>
        ''' Chooses the fallback row extent that the linear planner uses for items that have no
        ''' specific height. Tiles use the tile row height. Other modes use the layout plan's row
        ''' height, or else the configured row height with a floor of 28 dip.
        ''' </summary>
        Private Function ResolveDefaultLinearItemExtentPx(dpi As Single) As Single
            Select Case _viewMode
                Case DRAVOLIOListViewMode.Tiles
                    Return ResolveTileRowHeight(dpi)

                Case Else
                    If _lastLayoutPlan IsNot Nothing Then
                        Return _lastLayoutPlan.RowHeightPx
                    End If

                    ' For example, at dpi 1.5 with _rowHeightDip of 24, this returns Max(42, 36),
                    ' which is 42px.
                    Return Math.Max(28.0F * dpi, _rowHeightDip * dpi)
            End Select
        End Function

        ''' <summary>
        ''' Rebuilds the linear plan from the items, viewport and current scroll offset, stores it
        ''' in _lastVirtualizationPlan and returns its total extent. The early returns give 0 for an
        ''' unsupported mode or a collapsed viewport without touching the stored plan.
        ''' </summary>
        Private Function RefreshListViewVirtualizationPlan(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                           dpi As Single) As Single
            If Not IsSharedLinearVirtualizationMode() Then Return 0.0F
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return 0.0F

            ' The item-collection and layout revision counters go in with the inputs. The height
            ' callback captures dpi so the coordinator can ask for the height of any single index.
            _lastVirtualizationPlan = _virtualization.PrepareLinearPlan(
        ctx,
        _items,
        _viewMode,
        ResolveDefaultLinearItemExtentPx(dpi),
        _lastRowsViewportPx,
        ResolveScrollOffsetPx(),
        _itemCollectionRevision,
        _layoutRevision,
        Function(index As Integer) ResolveItemRowHeightPx(index, dpi))

            If _lastVirtualizationPlan Is Nothing Then Return 0.0F
            Return _lastVirtualizationPlan.TotalExtentPx
        End Function

        ''' <summary>
        ''' Rebuilds only when there is no plan or the cached one is empty, otherwise the cached
        ''' plan is returned as is. If the rebuild still yields Nothing, an empty plan is returned,
        ''' so callers can always loop over Requests without a null check.
        ''' </summary>
        Private Function EnsureListViewVirtualizationPlan(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                          dpi As Single) As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan
            If _lastVirtualizationPlan Is Nothing OrElse _lastVirtualizationPlan.IsEmpty Then
                RefreshListViewVirtualizationPlan(ctx, dpi)
            End If

            Return If(_lastVirtualizationPlan,
            New Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
                Privarex.UI.Virtualization.DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0))
        End Function

        ''' <summary>
        ''' Builds the LargeIcon grid plan from the tile size and the number of columns that fit,
        ''' stores it and returns it. An unsupported mode or a collapsed viewport returns a fresh
        ''' empty plan instead of Nothing, which makes ResolveViewContentHeight report an extent of
        ''' 0.
        ''' </summary>
        Private Function RefreshLargeIconVirtualizationPlan(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                            dpi As Single) As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan
            If Not DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLargeIconController(_viewMode) Then
                Return New Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
                Privarex.UI.Virtualization.DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0)
            End If

            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
                Return New Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
                Privarex.UI.Virtualization.DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0)
            End If

            Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
            Dim cols As Integer = ResolveLargeIconColumnCount(tileSize.Width)
            ' Guards the grid math against a zero column count, even though
            ' ResolveLargeIconColumnCount already returns at least 1.
            If cols <= 0 Then cols = 1

            ' The flag that tells whether group headers exist is passed along, so the planner can
            ' treat header rows separately from rows of tiles.
            _lastVirtualizationPlan = _virtualization.PrepareLargeIconPlan(
        ctx,
        _items,
        tileSize.Height,
        cols,
        _lastRowsViewportPx,
        ResolveScrollOffsetPx(),
        _itemCollectionRevision,
        _layoutRevision,
        _groupHeaderCount > 0,
        Function(index As Integer) ResolveItemRowHeightPx(index, dpi))

            Return _lastVirtualizationPlan
        End Function

        ''' <summary>
        ''' Same reuse-or-rebuild rule as EnsureListViewVirtualizationPlan, but for the LargeIcon
        ''' planner, with the same empty-plan fallback.
        ''' </summary>
        Private Function EnsureLargeIconVirtualizationPlan(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                                           dpi As Single) As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan
            If _lastVirtualizationPlan Is Nothing OrElse _lastVirtualizationPlan.IsEmpty Then
                RefreshLargeIconVirtualizationPlan(ctx, dpi)
            End If

            Return If(_lastVirtualizationPlan,
            New Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
                Privarex.UI.Virtualization.DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0))
        End Function

        ''' <summary>
        ''' Reads the scroll controller's offset defensively. A missing controller or a throwing
        ''' getter gives 0. Negative, NaN and infinite values are also turned into 0, so every
        ''' position computed from the offset stays finite and never goes above the content top.
        ''' </summary>
        Private Function ResolveScrollOffsetPx() As Single
            If _scroll Is Nothing Then Return 0.0F

            Dim resolvedOffset As Single = 0.0F
            Try
                resolvedOffset = _scroll.Offset
            Catch ex As Exception
                ' The exception goes to the render-fallback silencer instead of being rethrown, so
                ' a failing scroll source cannot break a paint pass.
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex,
                                                                              Nothing,
                                                                              NameOf(ResolveScrollOffsetPx),
                                                                              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\List\ListView\Rendering\DRAVOLIOListView.Rendering.Virtualization.vb",
                                                                              136)
                resolvedOffset = 0.0F
            End Try

            If resolvedOffset < 0.0F OrElse Single.IsNaN(resolvedOffset) OrElse Single.IsInfinity(resolvedOffset) Then
                Return 0.0F
            End If

            Return resolvedOffset
        End Function

        ''' <summary>
        ''' Without a layout plan, a tile row is the larger of 68 dip and the Large icon-mode row
        ''' height from the collection tokens, scaled by dpi.
        ''' </summary>
        Private Function ResolveTileRowHeight(dpi As Single) As Single
            If _lastLayoutPlan IsNot Nothing Then
                Return _lastLayoutPlan.TileRowHeightPx
            End If

            Return Math.Max(68.0F * dpi, Privarex.UI.Values.CollectionTokens.RowHeightDip(Privarex.UI.Values.DRAVOLIOListTreeIconSizeMode.Large) * dpi)
        End Function

        ''' <summary>
        ''' Without a layout plan, tiles fall back to a 104 dip square. For example, at dpi 1.25
        ''' that is 130x130 px.
        ''' </summary>
        Private Function ResolveLargeIconTileSize(dpi As Single) As SKSize
            If _lastLayoutPlan IsNot Nothing Then
                Return _lastLayoutPlan.LargeIconTileSizePx
            End If

            Return New SKSize(
            Math.Max(104.0F * dpi, 104.0F * dpi),
            Math.Max(104.0F * dpi, 104.0F * dpi))
        End Function

        ''' <summary>
        ''' Counts how many whole tiles fit across the rows viewport, with a minimum of 1. For
        ''' example, a 500px viewport with 104px tiles gives Floor(4.8), which is 4 columns.
        ''' </summary>
        Private Function ResolveLargeIconColumnCount(tileWidthPx As Single) As Integer
            If _lastRowsViewportPx.Width <= 1.0F Then Return 1
            If tileWidthPx <= 1.0F Then Return 1

            Dim cols As Integer = CInt(Math.Floor(_lastRowsViewportPx.Width / tileWidthPx))
            If cols < 1 Then cols = 1
            Return cols
        End Function

        ''' <summary>
        ''' Centres the tile grid horizontally by splitting the leftover width equally on both
        ''' sides. For example, 4 columns of 104px in a 500px viewport leave 84px, so the grid
        ''' starts 42px right of the viewport's left edge. When the grid is as wide as the viewport
        ''' or wider, it starts at the left edge.
        ''' </summary>
        Private Function ResolveLargeIconGridLeftPx(cols As Integer,
                                                    tileWidthPx As Single) As Single
            If _lastRowsViewportPx.Width <= 1.0F Then Return _lastRowsViewportPx.Left
            If cols <= 0 OrElse tileWidthPx <= 1.0F Then Return _lastRowsViewportPx.Left

            Dim gridWidth As Single = cols * tileWidthPx
            Dim centerPad As Single = _lastRowsViewportPx.Width - gridWidth
            If centerPad <= 0.0F Then Return _lastRowsViewportPx.Left

            Return _lastRowsViewportPx.Left + centerPad * 0.5F
        End Function

        ''' <summary>
        ''' Adds up the LargeIcon content height with groups taken into account. Each header item
        ''' adds its own row height. Each run of non-header items between headers adds Ceiling(n /
        ''' cols) rows of tile height. For example, a 30px header followed by 7 items in 3 columns
        ''' gives 30 + 3 × 104, which is 342px. Null items count as ordinary tiles.
        ''' </summary>
        Private Function ResolveLargeIconGroupedContentHeight(dpi As Single) As Single
            If _items.Count <= 0 Then Return 0.0F

            Dim sizePx As SKSize = ResolveLargeIconTileSize(dpi)
            Dim cols As Integer = ResolveLargeIconColumnCount(sizePx.Width)
            If cols <= 0 Then cols = 1

            Dim total As Single = 0.0F
            Dim index As Integer = 0

            While index < _items.Count
                Dim item As DRAVOLIOListViewItem = _items(index)
                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    total += ResolveItemRowHeightPx(index, dpi)
                    index += 1
                    Continue While
                End If

                ' The inner loop consumes the whole run up to the next header or the end, so the
                ' outer loop always restarts on a header or finishes.
                Dim nonHeaderCount As Integer = 0
                While index < _items.Count
                    Dim current As DRAVOLIOListViewItem = _items(index)
                    If current IsNot Nothing AndAlso current.IsGroupHeader Then
                        Exit While
                    End If

                    nonHeaderCount += 1
                    index += 1
                End While

                If nonHeaderCount > 0 Then
                    Dim rowCount As Integer = CInt(Math.Ceiling(CDbl(nonHeaderCount) / CDbl(cols)))
                    total += rowCount * sizePx.Height
                End If
            End While

            Return total
        End Function

        ''' <summary>
        ''' Finds the vertical band, in content coordinates, of one LargeIcon item by walking the
        ''' same header and section layout as ResolveLargeIconGroupedContentHeight. It returns
        ''' False, with top and bottom left at 0, for an index out of range, a null item or an item
        ''' that is not selectable.
        ''' </summary>
        Private Function TryResolveLargeIconItemScrollBand(index As Integer,
                                                           dpi As Single,
                                                           ByRef top As Single,
                                                           ByRef bottom As Single) As Boolean
            top = 0.0F
            bottom = 0.0F

            If index < 0 OrElse index >= _items.Count Then Return False
            If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then Return False

            Dim sizePx As SKSize = ResolveLargeIconTileSize(dpi)
            Dim cols As Integer = ResolveLargeIconColumnCount(sizePx.Width)
            If cols <= 0 Then cols = 1

            Dim runningTop As Single = 0.0F
            Dim cursor As Integer = 0

            While cursor < _items.Count
                Dim item As DRAVOLIOListViewItem = _items(cursor)
                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    runningTop += ResolveItemRowHeightPx(cursor, dpi)
                    cursor += 1
                    Continue While
                End If

                Dim sectionStartIndex As Integer = cursor
                Dim itemCount As Integer = 0

                While cursor < _items.Count
                    Dim current As DRAVOLIOListViewItem = _items(cursor)
                    If current IsNot Nothing AndAlso current.IsGroupHeader Then
                        Exit While
                    End If

                    itemCount += 1
                    cursor += 1
                End While

                If itemCount <= 0 Then
                    Continue While
                End If

                ' Inside the target section, the row is the item's position in that section
                ' divided by the column count. For example, with runningTop at 30, the 5th item
                ' (local 4) in 3 columns falls in row 1, so top is 134 and bottom is 238 for 104px
                ' tiles.
                If index >= sectionStartIndex AndAlso index < sectionStartIndex + itemCount Then
                    Dim localIndex As Integer = index - sectionStartIndex
                    Dim localRow As Integer = localIndex \ cols
                    top = runningTop + localRow * sizePx.Height
                    bottom = top + sizePx.Height
                    Return True
                End If

                ' A section that does not hold the target still moves runningTop down by all of
                ' its rows, including a partly filled last row.
                Dim rowCount As Integer = CInt(Math.Ceiling(CDbl(itemCount) / CDbl(cols)))
                runningTop += rowCount * sizePx.Height
            End While

            Return False
        End Function

        ''' <summary>
        ''' Draws the Tiles view from the linear realization plan, clipped to the rows viewport.
        ''' Each request's content offset, minus the scroll offset, becomes a screen Y. Group
        ''' headers span the full viewport width. Other items get a shared row background and then
        ''' tile content.
        ''' </summary>
        Private Sub DrawTileItems(canvas As SKCanvas,
                                  ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                  dpi As Single)
            If _scroll Is Nothing Then Return
            If _items.Count <= 0 Then Return
            If _lastRowsViewportPx.Width <= 1.0F Then Return
            If _lastRowsViewportPx.Height <= 1.0F Then Return

            ' The save count taken here lets the Finally block remove the clip even if drawing an
            ' item throws.
            Dim save As Integer = canvas.Save()
            Try
                canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, False)

                Dim plan As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureListViewVirtualizationPlan(ctx, dpi)
                Dim scrollOffset As Single = ResolveScrollOffsetPx()

                For Each request As Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest In plan.Requests
                    Dim index As Integer = request.Index
                    If index < 0 OrElse index >= _items.Count Then Continue For

                    Dim item As DRAVOLIOListViewItem = _items(index)
                    ' Each extent is forced to at least 1px, so a zero-height request cannot
                    ' produce an empty rectangle.
                    Dim extent As Single = Math.Max(1.0F, request.ExtentPx)
                    Dim top As Single = _lastRowsViewportPx.Top - scrollOffset + request.OffsetPx
                    ' Items entirely above the viewport are skipped. The loop stops at the first
                    ' item below it, which assumes the plan lists requests in ascending offset
                    ' order.
                    If top + extent < _lastRowsViewportPx.Top Then Continue For
                    If top > _lastRowsViewportPx.Bottom Then Exit For

                    If item IsNot Nothing AndAlso item.IsGroupHeader Then
                        Dim headerRect As New SKRect(
                        _lastRowsViewportPx.Left,
                        top,
                        _lastRowsViewportPx.Right,
                        top + extent)
                        DrawGroupHeaderRow(canvas, ctx, dpi, headerRect, item.Text)
                    ElseIf item IsNot Nothing Then
                        Dim state As Privarex.UI.General.DRAVOLIOVisualInteractionState = ResolveRowState(index)
                        ' Row metrics come from the shared list row layout with the item's index
                        ' and the total count. The background and the tile body therefore use the
                        ' same geometry as the Details rows.
                        Dim metrics As Privarex.UI.Components.ListPopup.ListRowLayout.RowMetrics =
                        Privarex.UI.Components.ListPopup.ListRowLayout.BuildRowMetrics(
                            _rowContract,
                            _lastRowsViewportPx,
                            top,
                            extent,
                            dpi,
                            index,
                            _items.Count)

                        DrawDetailsRowBackground(canvas, ctx, dpi, metrics, state)
                        DrawTileItemContent(canvas, ctx, dpi, metrics.BodyRect, item, state)
                    End If
                Next

                ' The selection motion overlay is drawn after all items and still inside the clip,
                ' so it appears on top of the rows but not over the header.
                DrawSelectionMotionOverlay(canvas, ctx, dpi)
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        ''' <summary>
        ''' Lays out one tile's content inside the row body. The icon is vertically centred near the
        ''' left edge, the title sits in a band from textTop to textBottom, and the first sub-item
        ''' appears below it as faded secondary text. Every offset comes from the layout plan when
        ''' there is one, or else from fixed dip defaults.
        ''' </summary>
        Private Sub DrawTileItemContent(canvas As SKCanvas,
                                        ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                        dpi As Single,
                                        bodyRect As SKRect,
                                        item As DRAVOLIOListViewItem,
                                        state As Privarex.UI.General.DRAVOLIOVisualInteractionState)
            If item Is Nothing Then Return
            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then Return

            Dim theme As Privarex.UI.Theming.IMASAppTheme = ctx.Theme
            ' Missing theme, List family or RowText colours mean the text colour cannot be
            ' resolved, so the tile body stays blank.
            If theme Is Nothing OrElse Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing OrElse
                             Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List.RowText Is Nothing Then Return

            Dim iconSizePx As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.TileIconSizePx, 44.0F * dpi)
            Dim iconLeftPx As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.TileIconLeftPx, 12.0F * dpi)
            Dim textGapPx As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.TileTextGapPx, 10.0F * dpi)
            Dim textTopPx As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.TileTextTopPx, 8.0F * dpi)
            ' textBottomPx is both where the title's band ends and where the secondary line
            ' starts, so the two lines never overlap.
            Dim textBottomPx As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.TileSubTextTopPx, 30.0F * dpi)
            Dim bottomPadPx As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.TileBottomPadPx, 6.0F * dpi)

            Dim iconRect As New SKRect(
            bodyRect.Left + iconLeftPx,
            bodyRect.MidY - iconSizePx * 0.5F,
            bodyRect.Left + iconLeftPx + iconSizePx,
            bodyRect.MidY + iconSizePx * 0.5F)
            DrawItemIcon(canvas, item, iconRect, dpi)

            Dim textColor As SKColor = ResolveTextColor(Privarex.UI.Theming.DRAVOLIOAppThemeContracts.Families(theme).List.RowText, theme, state)
            Dim textRect As New SKRect(
            iconRect.Right + textGapPx,
            bodyRect.Top + textTopPx,
            bodyRect.Right - textGapPx,
            bodyRect.Top + textBottomPx)

            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            item.Text,
            textRect,
            dpi,
            Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            textColor,
            Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)

            ' Only the first sub-item is used as secondary text. A missing or empty sub-item list
            ' leaves it blank.
            Dim subText As String = String.Empty
            If item.SubItems IsNot Nothing AndAlso item.SubItems.Count > 0 Then
                subText = item.SubItems(0)
            End If

            If Not String.IsNullOrWhiteSpace(subText) Then
                ' Secondary text is drawn whenever there is no layout plan. With a plan, it is
                ' drawn only if the plan allows it, for example when the tile row is too short for
                ' a second line.
                If _lastLayoutPlan Is Nothing OrElse _lastLayoutPlan.ShowTileSecondaryText Then
                    Dim subTextRect As New SKRect(
                    iconRect.Right + textGapPx,
                    bodyRect.Top + textBottomPx,
                    bodyRect.Right - textGapPx,
                    bodyRect.Bottom - bottomPadPx)

                    Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    subText,
                    subTextRect,
                    dpi,
                    Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    textColor.WithAlpha(170),
                    Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Draws the LargeIcon grid. Each plan request names a row band kept by the coordinator. A
        ''' header band draws its header item across the full viewport width. An item band places
        ''' items FirstItemIndex to LastItemIndex left to right from the centred grid origin, one
        ''' column per position within the band.
        ''' </summary>
        Private Sub DrawLargeIconItems(canvas As SKCanvas,
                                       ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                       dpi As Single)
            If _scroll Is Nothing Then Return
            If _items.Count <= 0 Then Return
            If _lastRowsViewportPx.Width <= 1.0F Then Return
            If _lastRowsViewportPx.Height <= 1.0F Then Return

            Dim sizePx As SKSize = ResolveLargeIconTileSize(dpi)
            Dim cols As Integer = ResolveLargeIconColumnCount(sizePx.Width)
            If cols <= 0 Then cols = 1

            Dim gridLeftPx As Single = ResolveLargeIconGridLeftPx(cols, sizePx.Width)
            Dim scrollOffset As Single = ResolveScrollOffsetPx()
            ' The plan is resolved before the canvas is saved. If building the plan throws, the
            ' canvas state has not been changed yet.
            Dim plan As Privarex.UI.Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureLargeIconVirtualizationPlan(ctx, dpi)
            Dim save As Integer = canvas.Save()

            Try
                canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, False)

                For Each request As Privarex.UI.Virtualization.DRAVOLIOVirtualizationItemRequest In plan.Requests
                    Dim band As DRAVOLIOListViewLargeIconRowBand = Nothing
                    ' Requests without a matching band in the coordinator are skipped instead of
                    ' treated as errors.
                    If Not _virtualization.TryGetLargeIconBand(request.Index, band) Then Continue For

                    Dim top As Single = _lastRowsViewportPx.Top - scrollOffset + request.OffsetPx
                    If top + request.ExtentPx < _lastRowsViewportPx.Top Then Continue For
                    If top > _lastRowsViewportPx.Bottom Then Exit For

                    If band.IsGroupHeader Then
                        Dim headerItemIndex As Integer = band.HeaderItemIndex
                        ' A header band whose item index is out of range or points to a null item
                        ' is skipped, so later bands are still drawn.
                        If headerItemIndex < 0 OrElse headerItemIndex >= _items.Count Then Continue For

                        Dim headerItem As DRAVOLIOListViewItem = _items(headerItemIndex)
                        If headerItem Is Nothing Then Continue For

                        Dim headerRect As New SKRect(
                        _lastRowsViewportPx.Left,
                        top,
                        _lastRowsViewportPx.Right,
                        top + request.ExtentPx)
                        DrawGroupHeaderRow(canvas, ctx, dpi, headerRect, headerItem.Text)
                        Continue For
                    End If

                    For itemIndex As Integer = band.FirstItemIndex To band.LastItemIndex
                        If itemIndex < 0 OrElse itemIndex >= _items.Count Then Continue For

                        Dim localColumn As Integer = itemIndex - band.FirstItemIndex
                        ' An item's column is its distance from the band's first item. Anything
                        ' beyond the current column count is dropped, which can happen when the
                        ' band was built for a wider viewport.
                        If localColumn < 0 OrElse localColumn >= cols Then Continue For

                        Dim left As Single = gridLeftPx + localColumn * sizePx.Width
                        Dim itemTop As Single = top
                        If itemTop + sizePx.Height < _lastRowsViewportPx.Top Then Continue For
                        If itemTop > _lastRowsViewportPx.Bottom Then Continue For

                        ' Each tile is inset by the layout plan's pad on all four sides, or by 4
                        ' dip without a plan. For example, a 104px cell at dpi 1 draws a 96x96
                        ' tile.
                        Dim tileRect As New SKRect(
                        left + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, 4.0F * dpi),
                        itemTop + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, 4.0F * dpi),
                        left + sizePx.Width - If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, 4.0F * dpi),
                        itemTop + sizePx.Height - If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, 4.0F * dpi))

                        Dim item As DRAVOLIOListViewItem = _items(itemIndex)
                        DrawLargeIconItem(canvas, ctx, dpi, tileRect, item, itemIndex)
                    Next
                Next

                ' As in Tiles mode, the selection overlay is painted last and inside the rows
                ' clip.
                DrawSelectionMotionOverlay(canvas, ctx, dpi)
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

#End Region

    End Class

End Namespace
