' Coordinates virtualization for a list view in two shapes: a linear path for List, Details and
' Tiles modes, where each item is one virtual row, and a large-icon path, where items are grouped
' into row bands (tile rows and group-header rows) and each band is one virtual row. Each Prepare
' method compares the inputs with a cached baseline to decide whether to invalidate measurements
' or rebuild the band projection. It then configures its consumer coordinator and asks it for a
' realization plan for the viewport. Finally it records measured extents for the realized rows and
' asks for the plan again if any extent changed. Hit testing, scroll requests and total extents
' read the state left by the latest Prepare call, so Prepare must run first.
Option Strict On

Imports Privarex.UI.Virtualization

Namespace Components


    ''' <summary>
    ''' Holds two independent consumer coordinators, so the linear state and the large-icon state
    ''' keep their own measurements and can be prepared in turn without clearing each other.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewVirtualizationCoordinator

        ''' <summary>
        ''' Indices in this coordinator are item indices, one virtual row per item.
        ''' </summary>
        Private ReadOnly _linear As New DRAVOLIOLinearVirtualizationConsumerCoordinator
        ''' <summary>
        ''' Indices in this coordinator are band row indices, not item indices; a row is either a
        ''' tile row or a group header.
        ''' </summary>
        Private ReadOnly _largeIconRows As New DRAVOLIOLinearVirtualizationConsumerCoordinator
        ''' <summary>
        ''' Filled only for the grouped projection; in the flat projection it stays empty and bands
        ''' are built on demand by TryCreateFlatLargeIconBand.
        ''' </summary>
        Private ReadOnly _largeIconBands As New List(Of DRAVOLIOListViewLargeIconRowBand)

        ''' <summary>
        ''' The -1 sentinels and the False baseline flag make the first PrepareLinearPlan call
        ''' always refresh measurements.
        ''' </summary>
        Private _lastMeasurementItemRevision As Integer = -1
        Private _lastMeasurementLayoutRevision As Integer = -1
        Private _lastMeasurementMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.List
        Private _lastMeasurementDefaultExtentPx As Single = -1.0F
        Private _hasMeasurementBaseline As Boolean

        ''' <summary>
        ''' The large-icon baseline also feeds flat band creation and item-to-row lookup, so those
        ''' always reflect the last rebuild, not the latest arguments.
        ''' </summary>
        Private _lastLargeIconItemRevision As Integer = -1
        Private _lastLargeIconLayoutRevision As Integer = -1
        Private _lastLargeIconColumnCount As Integer = -1
        Private _lastLargeIconItemCount As Integer = -1
        Private _lastLargeIconTileHeightPx As Single = -1.0F
        Private _lastLargeIconContainsGroupHeaders As Boolean
        Private _lastLargeIconFlatProjection As Boolean
        Private _hasLargeIconBaseline As Boolean

        ''' <summary>
        ''' Starts as an empty plan, so LastLargeIconPlan is never Nothing and hit testing returns
        ''' -1 until a real plan exists.
        ''' </summary>
        Private _lastLargeIconPlan As New DRAVOLIOVirtualizationRealizationPlan(
        DRAVOLIOVirtualizationRange.Empty,
        CType(Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(), IEnumerable(Of DRAVOLIOVirtualizationItemRequest)),
        0.0F,
        0,
        0,
        0)

        Friend ReadOnly Property LastPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _linear.LastPlan
            End Get
        End Property

        Friend ReadOnly Property LastLargeIconPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _lastLargeIconPlan
            End Get
        End Property

        Friend ReadOnly Property LinearDiagnosticsSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot
            Get
                Return _linear.DiagnosticsSnapshot
            End Get
        End Property

        ''' <summary>
        ''' These three modes lay items out one per vertical row and can share the linear
        ''' coordinator.
        ''' </summary>
        Friend Shared Function SupportsSharedLinearController(mode As DRAVOLIOListViewMode) As Boolean
            Return mode = DRAVOLIOListViewMode.List OrElse
                   mode = DRAVOLIOListViewMode.Details OrElse
                   mode = DRAVOLIOListViewMode.Tiles
        End Function

        Friend Shared Function SupportsSharedLargeIconController(mode As DRAVOLIOListViewMode) As Boolean
            Return mode = DRAVOLIOListViewMode.LargeIcon
        End Function

        ''' <summary>
        ''' Builds the realization plan for the linear modes: the coordinator places unmeasured
        ''' items at the default extent and measured items at their recorded extents, and
        ''' resolveItemExtentPx supplies real extents for realized items.
        ''' </summary>
        Friend Function PrepareLinearPlan(
            ctx As Theming.DRAVOLIOThemeContext,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            mode As DRAVOLIOListViewMode,
            defaultItemExtentPx As Single,
            viewportRectPx As SkiaSharp.SKRect,
            viewportOffsetPx As Single,
            itemCollectionRevision As Integer,
            layoutRevision As Integer,
            resolveItemExtentPx As Func(Of Integer, Single)) As DRAVOLIOVirtualizationRealizationPlan

            ' A null list is treated as empty, and the default extent is clamped to at least 1 px
            ' so the coordinator never gets a zero or negative estimate.
            Dim safeItems = If(items, CType(Array.Empty(Of DRAVOLIOListViewItem)(), IReadOnlyList(Of DRAVOLIOListViewItem)))
            Dim itemCount = Math.Max(0, safeItems.Count)
            Dim safeDefaultExtent = Math.Max(1.0F, defaultItemExtentPx)

            ' Configure runs on every call, so a changed item count or default extent reaches the
            ' coordinator even when no refresh happens.
            _linear.Configure(
                itemCount,
                safeDefaultExtent,
                3,
                DRAVOLIOVirtualizationAxis.Vertical,
                DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            ' The mode is folded into the revision, so switching between List, Details and Tiles
            ' changes the stamp even when both revisions stay the same.
            Dim itemRevision = CombineRevisions(itemCollectionRevision, layoutRevision, CInt(mode))
            Dim stamp = DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                ctx,
                itemRevision,
                DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                    viewportRectPx.Width,
                    viewportRectPx.Height),
                viewportRectPx.Height)

            ' The decision may be Nothing; ShouldRefreshMeasurements treats Nothing as no
            ' invalidation.
            Dim decision = _linear.EvaluateEnvironment(stamp)

            ' After an invalidation the baseline is stored, so the next call with the same inputs
            ' keeps the recorded measured extents instead of clearing them again.
            If ShouldRefreshMeasurements(
                decision,
                itemCollectionRevision,
                layoutRevision,
                mode,
                safeDefaultExtent) Then

                _linear.InvalidateMeasurements(
                    DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)

                _lastMeasurementItemRevision = itemCollectionRevision
                _lastMeasurementLayoutRevision = layoutRevision
                _lastMeasurementMode = mode
                _lastMeasurementDefaultExtentPx = safeDefaultExtent
                _hasMeasurementBaseline = True
            End If

            ' Negative offsets and heights are clamped to zero before planning.
            Dim plan = _linear.UpdateViewport(
                Math.Max(0.0F, viewportOffsetPx),
                Math.Max(0.0F, viewportRectPx.Height))

            ' The first plan places realized items with estimated extents; once real extents are
            ' recorded, the offsets of later rows can shift, so the plan is rebuilt once to match.
            ' Items that first appear in the second plan are measured on a later call.
            If RecordMeasuredOverridesForPlan(
                safeItems,
                safeDefaultExtent,
                resolveItemExtentPx,
                plan) Then

                plan = _linear.UpdateViewport(
                    Math.Max(0.0F, viewportOffsetPx),
                    Math.Max(0.0F, viewportRectPx.Height))
            End If

            Return plan
        End Function

        Friend Function ResolveLinearTotalExtentPx() As Single
            Return _linear.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' Returns -1 when the rows viewport is one pixel or less in either direction, or when the
        ''' point lies outside it.
        ''' </summary>
        Friend Function ResolveLinearHitIndex(
            ptPx As SkiaSharp.SKPoint,
            rowsViewportPx As SkiaSharp.SKRect,
            viewportOffsetPx As Single) As Integer

            If rowsViewportPx.Width <= 1.0F OrElse rowsViewportPx.Height <= 1.0F Then Return -1
            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then Return -1

            Return _linear.ResolveIndexAtPointY(
                ptPx.Y,
                rowsViewportPx.Top,
                rowsViewportPx.Bottom,
                viewportOffsetPx)
        End Function

        Friend Function CreateLinearScrollRequest(
            index As Integer,
            viewportOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest

            Return _linear.CreateScrollToIndexRequest(
                index,
                viewportOffsetPx,
                viewportExtentPx,
                alignment)
        End Function

        ''' <summary>
        ''' Builds the realization plan for the large-icon grid, where each virtual row is a band
        ''' from the projection. Header heights come from resolveHeaderExtentPx only when the
        ''' projection is rebuilt, so a viewport-only change reuses the cached bands.
        ''' </summary>
        Friend Function PrepareLargeIconPlan(
            ctx As Theming.DRAVOLIOThemeContext,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            tileHeightPx As Single,
            columnCount As Integer,
            viewportRectPx As SkiaSharp.SKRect,
            viewportOffsetPx As Single,
            itemCollectionRevision As Integer,
            layoutRevision As Integer,
            containsGroupHeaders As Boolean,
            resolveHeaderExtentPx As Func(Of Integer, Single)) As DRAVOLIOVirtualizationRealizationPlan

            ' Column count and tile height are clamped to at least 1, and an empty list never
            ' counts as grouped, so it always takes the flat path.
            Dim safeItems = If(items, CType(Array.Empty(Of DRAVOLIOListViewItem)(), IReadOnlyList(Of DRAVOLIOListViewItem)))
            Dim safeColumns = Math.Max(1, columnCount)
            Dim safeTileHeight = Math.Max(1.0F, tileHeightPx)
            Dim itemCount = Math.Max(0, safeItems.Count)
            Dim hasGroupHeaders = containsGroupHeaders AndAlso itemCount > 0

            ' The projection is rebuilt only when a revision, the column count, the item count,
            ' the header flag or the tile height changes.
            If ShouldRebuildLargeIconProjection(
                itemCollectionRevision,
                layoutRevision,
                safeColumns,
                itemCount,
                safeTileHeight,
                hasGroupHeaders) Then

                RebuildLargeIconProjection(
                    safeItems,
                    safeColumns,
                    safeTileHeight,
                    resolveHeaderExtentPx,
                    hasGroupHeaders)

                ' The baseline is written after the rebuild because the flat band helpers read
                ' these fields.
                _hasLargeIconBaseline = True
                _lastLargeIconItemRevision = itemCollectionRevision
                _lastLargeIconLayoutRevision = layoutRevision
                _lastLargeIconColumnCount = safeColumns
                _lastLargeIconItemCount = itemCount
                _lastLargeIconTileHeightPx = safeTileHeight
                _lastLargeIconContainsGroupHeaders = hasGroupHeaders
            End If

            ' Must follow the rebuild, since the row count depends on whether the projection is
            ' flat and on how many bands it produced.
            _largeIconRows.Configure(
            ResolveLargeIconVirtualRowCount(itemCount, safeColumns),
            safeTileHeight,
            2,
            DRAVOLIOVirtualizationAxis.Vertical,
            DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells)

            ' Column and item counts go into the stamp revision, so a reflow to another column
            ' count invalidates the row measurements.
            Dim itemRevision =
                CombineLargeIconRevisions(
                    itemCollectionRevision,
                    layoutRevision,
                    safeColumns,
                    itemCount)

            Dim stamp =
                DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                    ctx,
                    itemRevision,
                    DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                        viewportRectPx.Width,
                        viewportRectPx.Height),
                    viewportRectPx.Height)

            Dim decision = _largeIconRows.EvaluateEnvironment(stamp)

            ' Unlike the linear path, only the environment decision triggers an invalidation here.
            If decision IsNot Nothing AndAlso decision.Invalidated Then
                _largeIconRows.InvalidateMeasurements(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)
            End If

            ' The plan is stored because hit testing and LastLargeIconPlan read it later.
            _lastLargeIconPlan = _largeIconRows.UpdateViewport(Math.Max(0.0F, viewportOffsetPx), Math.Max(0.0F, viewportRectPx.Height))

            ' In the grouped projection, band extents such as header heights are recorded as
            ' measured rows, and the plan is rebuilt once so row offsets include them.
            If RecordLargeIconMeasuredRowsForPlan(_lastLargeIconPlan) Then
                _lastLargeIconPlan = _largeIconRows.UpdateViewport(Math.Max(0.0F, viewportOffsetPx), Math.Max(0.0F, viewportRectPx.Height))
            End If

            Return _lastLargeIconPlan
        End Function

        Friend Function ResolveLargeIconTotalExtentPx() As Single
            Return _largeIconRows.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' In the flat projection the band is computed from the row index; in the grouped
        ''' projection it is looked up in the cached band list. False means no band exists for that
        ''' row.
        ''' </summary>
        Friend Function TryGetLargeIconBand(
            rowIndex As Integer,
            ByRef band As DRAVOLIOListViewLargeIconRowBand) As Boolean

            If _lastLargeIconFlatProjection Then
                Return TryCreateFlatLargeIconBand(rowIndex, band)
            End If

            If rowIndex < 0 OrElse rowIndex >= _largeIconBands.Count Then
                band = Nothing
                Return False
            End If

            band = _largeIconBands(rowIndex)
            Return band IsNot Nothing
        End Function

        ''' <summary>
        ''' Walks the rows of the last large-icon plan to find the one whose vertical span holds the
        ''' point, then maps the x position to a column within that band. Returns -1 for headers,
        ''' gaps and empty cells.
        ''' </summary>
        Friend Function ResolveLargeIconHitIndex(
            ptPx As SkiaSharp.SKPoint,
            rowsViewportPx As SkiaSharp.SKRect,
            viewportOffsetPx As Single,
            gridLeftPx As Single,
            tileWidthPx As Single,
            tilePadPx As Single) As Integer

            If rowsViewportPx.IsEmpty OrElse
               rowsViewportPx.Width <= 1.0F OrElse
               rowsViewportPx.Height <= 1.0F Then

                Return -1
            End If

            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then
                Return -1
            End If

            ' The last plan stands for what is on screen, so with no realized rows there is
            ' nothing to hit.
            If _lastLargeIconPlan Is Nothing OrElse _lastLargeIconPlan.IsEmpty Then
                Return -1
            End If

            Dim safeTileWidth = Math.Max(1.0F, tileWidthPx)
            Dim safePad = Math.Max(0.0F, tilePadPx)

            For Each request In _lastLargeIconPlan.Requests
                Dim band As DRAVOLIOListViewLargeIconRowBand = Nothing

                If Not TryGetLargeIconBand(request.Index, band) Then
                    Continue For
                End If

                ' Converts the row's content offset into viewport coordinates; for example,
                ' viewport top 40, scroll offset 300 and row offset 320 give rowTop 60.
                Dim rowTop = rowsViewportPx.Top - viewportOffsetPx + request.OffsetPx
                Dim rowBottom = rowTop + request.ExtentPx

                ' Both row edges are inclusive, so a point on a shared edge goes to the first
                ' matching row in request order.
                If ptPx.Y < rowTop OrElse ptPx.Y > rowBottom Then
                    Continue For
                End If

                ' A point on a header row stops the search and returns -1 rather than looking at
                ' other rows.
                If band.IsGroupHeader Then
                    Return -1
                End If

                Dim gridX = ptPx.X - gridLeftPx

                If gridX < 0.0F Then
                    Return -1
                End If

                ' For example, gridX 250 with tile width 100 gives column 2. Columns past the
                ' band's item count, as in a short last row, return -1.
                Dim column = CInt(Math.Floor(gridX / safeTileWidth))

                If column < 0 OrElse column >= band.ItemCount Then
                    Return -1
                End If

                Dim itemIndex = band.FirstItemIndex + column

                If itemIndex < band.FirstItemIndex OrElse itemIndex > band.LastItemIndex Then
                    Return -1
                End If

                ' The cell is inset by the pad on every side, so a point in the gap between tiles
                ' returns -1. With gridLeft 0, width 100 and pad 4, column 2 covers x from 204 to
                ' 296.
                Dim cellRect As New SkiaSharp.SKRect(
                gridLeftPx + (column * safeTileWidth) + safePad,
                rowTop + safePad,
                gridLeftPx + ((column + 1) * safeTileWidth) - safePad,
                rowBottom - safePad)

                If Not cellRect.Contains(ptPx.X, ptPx.Y) Then
                    Return -1
                End If

                Return itemIndex
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Maps an item index to its band row and asks the row coordinator to scroll there.
        ''' </summary>
        Friend Function CreateLargeIconScrollRequest(
            index As Integer,
            viewportOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest

            Dim rowIndex = ResolveLargeIconRowIndexForItem(index)

            If rowIndex < 0 Then
                ' When the item has no row (a header item, a negative index, or an index beyond
                ' the projection), the request is built directly from the clamped index, the
                ' current offset and the total extent, with no row lookup.
                Return New DRAVOLIOVirtualizationScrollRequest(
             Math.Max(0, index),
             Math.Max(0.0F, viewportOffsetPx),
             alignment,
             ResolveLargeIconTotalExtentPx())
            End If

            Return _largeIconRows.CreateScrollToIndexRequest(
             rowIndex,
             viewportOffsetPx,
             viewportExtentPx,
             alignment)
        End Function

        ''' <summary>
        ''' Refresh is needed on the first call, when the environment decision invalidates, when
        ''' either revision or the mode changes, or when the default extent moves by 0.001 px or
        ''' more.
        ''' </summary>
        Private Function ShouldRefreshMeasurements(
            decision As DRAVOLIOVirtualizationInvalidationDecision,
            itemCollectionRevision As Integer,
            layoutRevision As Integer,
            mode As DRAVOLIOListViewMode,
            defaultItemExtentPx As Single) As Boolean

            If Not _hasMeasurementBaseline Then Return True
            If decision IsNot Nothing AndAlso decision.Invalidated Then Return True
            If _lastMeasurementItemRevision <> itemCollectionRevision Then Return True
            If _lastMeasurementLayoutRevision <> layoutRevision Then Return True
            If _lastMeasurementMode <> mode Then Return True

            Return Math.Abs(_lastMeasurementDefaultExtentPx - defaultItemExtentPx) >= 0.001F
        End Function

        ''' <summary>
        ''' Records real extents for realized items only. Extents within 0.001 px of the default are
        ''' skipped because the estimate already covers them, and an extent is recorded only when it
        ''' is new or differs from the stored one. Returns True when anything was recorded, which
        ''' tells the caller to plan again.
        ''' </summary>
        Private Function RecordMeasuredOverridesForPlan(
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            defaultItemExtentPx As Single,
            resolveItemExtentPx As Func(Of Integer, Single),
            plan As DRAVOLIOVirtualizationRealizationPlan) As Boolean

            If items Is Nothing OrElse items.Count <= 0 Then Return False
            If resolveItemExtentPx Is Nothing Then Return False
            If plan Is Nothing OrElse plan.IsEmpty Then Return False

            Dim safeDefaultExtent = Math.Max(1.0F, defaultItemExtentPx)
            Dim anyChanged = False
            ' Keeps an index that appears in more than one request from being measured twice.
            Dim processed As New HashSet(Of Integer)

            For Each request In plan.Requests

                If request Is Nothing Then Continue For

                Dim index = request.Index

                If index < 0 OrElse index >= items.Count Then Continue For
                If Not processed.Add(index) Then Continue For
                If items(index) Is Nothing Then Continue For

                ' The resolver's result is clamped to at least 1 px, the same floor as the default
                ' extent.
                Dim actualExtent = Math.Max(1.0F, resolveItemExtentPx.Invoke(index))

                If Math.Abs(actualExtent - safeDefaultExtent) < 0.001F Then Continue For

                Dim previous = 0.0F

                If Not _linear.TryGetMeasuredExtent(index, previous) OrElse
                   Not (Math.Abs(previous - actualExtent) < 0.001F) Then

                    _linear.RecordMeasuredExtent(index, actualExtent)
                    anyChanged = True
                End If
            Next

            Return anyChanged
        End Function

        ''' <summary>
        ''' Same idea as ShouldRefreshMeasurements, over the inputs that shape the band projection.
        ''' </summary>
        Private Function ShouldRebuildLargeIconProjection(
            itemCollectionRevision As Integer,
            layoutRevision As Integer,
            columnCount As Integer,
            itemCount As Integer,
            tileHeightPx As Single,
            containsGroupHeaders As Boolean) As Boolean

            If Not _hasLargeIconBaseline Then Return True
            If _lastLargeIconItemRevision <> itemCollectionRevision Then Return True
            If _lastLargeIconLayoutRevision <> layoutRevision Then Return True
            If _lastLargeIconColumnCount <> columnCount Then Return True
            If _lastLargeIconItemCount <> itemCount Then Return True
            If _lastLargeIconContainsGroupHeaders <> containsGroupHeaders Then Return True

            Return Math.Abs(_lastLargeIconTileHeightPx - tileHeightPx) >= 0.001F
        End Function

        ''' <summary>
        ''' Rebuilds the band list. An empty list leaves no bands and a non-flat projection, so the
        ''' row count is 0. Without headers only the flat flag is set. With headers, each header
        ''' becomes one band and each run of non-header items is cut into rows of columnCount.
        ''' Example with 3 columns and items H,a,b,c,d,H,e: header at 0, row 1-3, row 4-4, header at
        ''' 5, row 6-6.
        ''' </summary>
        Private Sub RebuildLargeIconProjection(
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            columnCount As Integer,
            tileHeightPx As Single,
            resolveHeaderExtentPx As Func(Of Integer, Single),
            containsGroupHeaders As Boolean)

            _largeIconBands.Clear()
            _lastLargeIconFlatProjection = False

            If items Is Nothing OrElse items.Count <= 0 Then Return

            Dim safeColumns = Math.Max(1, columnCount)
            Dim safeTileHeight = Math.Max(1.0F, tileHeightPx)

            If Not containsGroupHeaders Then
                _lastLargeIconFlatProjection = True
                Return
            End If

            Dim index = 0
            While index < items.Count
                Dim item = items(index)

                ' Null items are treated as ordinary tiles, not headers.
                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    Dim headerExtent = safeTileHeight

                    If resolveHeaderExtentPx IsNot Nothing Then
                        headerExtent = Math.Max(1.0F, resolveHeaderExtentPx.Invoke(index))
                    End If

                    ' The band's row index is its position in the list, so band row indices run
                    ' from 0 in order.
                    _largeIconBands.Add(
                        DRAVOLIOListViewLargeIconRowBand.CreateGroupHeader(
                            _largeIconBands.Count,
                            index,
                            headerExtent))
                    ' A header takes exactly one item index.
                    index += 1
                    Continue While
                End If

                Dim sectionStart = index
                Dim sectionEnd = index

                ' Scans forward to the next header, so a section after a header always starts a
                ' fresh row.
                While sectionEnd < items.Count
                    Dim nextItem = items(sectionEnd)

                    If nextItem IsNot Nothing AndAlso nextItem.IsGroupHeader Then
                        Exit While
                    End If

                    sectionEnd += 1
                End While

                Dim sectionCount = sectionEnd - sectionStart

                If sectionCount > 0 Then
                    Dim sectionOffset = 0

                    While sectionOffset < sectionCount
                        Dim rowFirst = sectionStart + sectionOffset
                        ' The last row of a section is cut short at the section end instead of
                        ' taking items from the next group.
                        Dim rowLast = Math.Min(sectionStart + sectionCount - 1, rowFirst + safeColumns - 1)

                        _largeIconBands.Add(DRAVOLIOListViewLargeIconRowBand.CreateTileRow(_largeIconBands.Count, rowFirst, rowLast, safeTileHeight))
                        sectionOffset += safeColumns
                    End While
                End If

                index = sectionEnd
            End While
        End Sub

        ''' <summary>
        ''' The flat projection records nothing, because every row there uses the uniform tile
        ''' height passed to Configure.
        ''' </summary>
        Private Function RecordLargeIconMeasuredRowsForPlan(plan As DRAVOLIOVirtualizationRealizationPlan) As Boolean
            If _lastLargeIconFlatProjection Then Return False
            If plan Is Nothing OrElse plan.IsEmpty Then Return False

            Dim anyChanged = False

            For Each request In plan.Requests

                If request Is Nothing Then Continue For

                Dim band As DRAVOLIOListViewLargeIconRowBand = Nothing

                If Not TryGetLargeIconBand(request.Index, band) Then Continue For

                Dim previous = 0.0F

                ' The band's own row index is used as the key; in the grouped projection it equals
                ' the request index.
                If Not _largeIconRows.TryGetMeasuredExtent(band.RowIndex, previous) OrElse
                   Not (Math.Abs(previous - band.ExtentPx) < 0.001F) Then

                    _largeIconRows.RecordMeasuredExtent(band.RowIndex, band.ExtentPx)
                    anyChanged = True
                End If
            Next

            Return anyChanged
        End Function

        ''' <summary>
        ''' Flat rows are the ceiling of items over columns; for example, 10 items in 4 columns give
        ''' 3 rows. The grouped projection uses one row per band.
        ''' </summary>
        Private Function ResolveLargeIconVirtualRowCount(itemCount As Integer, columnCount As Integer) As Integer
            If _lastLargeIconFlatProjection Then
                Dim safeColumns = Math.Max(1, columnCount)
                Dim safeItems = Math.Max(0, itemCount)

                If safeItems <= 0 Then Return 0

                Return CInt(Math.Ceiling(CDbl(safeItems) / CDbl(safeColumns)))
            End If

            Return _largeIconBands.Count
        End Function

        ''' <summary>
        ''' Builds a flat tile row from the last rebuild's baseline. Example: row 2 with 4 columns
        ''' and 10 items gives items 8 to 9.
        ''' </summary>
        Private Function TryCreateFlatLargeIconBand(
            rowIndex As Integer,
            ByRef band As DRAVOLIOListViewLargeIconRowBand) As Boolean

            band = Nothing

            If rowIndex < 0 Then Return False
            If _lastLargeIconColumnCount <= 0 Then Return False
            If _lastLargeIconItemCount <= 0 Then Return False

            Dim first = rowIndex * _lastLargeIconColumnCount

            If first < 0 OrElse first >= _lastLargeIconItemCount Then Return False

            Dim last =
                Math.Min(
                    _lastLargeIconItemCount - 1,
                    first + _lastLargeIconColumnCount - 1)

            band =
                DRAVOLIOListViewLargeIconRowBand.CreateTileRow(
                    rowIndex,
                    first,
                    last,
                    Math.Max(1.0F, _lastLargeIconTileHeightPx))

            Return True
        End Function

        ''' <summary>
        ''' Flat projections use integer division; for example, item 9 with 4 columns is row 2.
        ''' Grouped projections scan the tile bands in order, and header items find no row and
        ''' return -1.
        ''' </summary>
        Private Function ResolveLargeIconRowIndexForItem(index As Integer) As Integer
            If index < 0 Then Return -1

            If _lastLargeIconFlatProjection Then
                If _lastLargeIconColumnCount <= 0 OrElse index >= _lastLargeIconItemCount Then
                    Return -1
                End If

                Return index \ _lastLargeIconColumnCount
            End If

            For Each band In _largeIconBands
                If band Is Nothing OrElse band.IsGroupHeader Then Continue For
                If index < band.FirstItemIndex OrElse index > band.LastItemIndex Then Continue For

                Return band.RowIndex
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Mixes three values into one non-negative code for the environment stamp. Negative inputs
        ''' count as 0, and the mask after each step keeps the value within Int32 and small enough
        ''' that the next multiply by 31 cannot overflow Long. Distinct inputs are not guaranteed
        ''' distinct codes.
        ''' </summary>
        Private Shared Function CombineRevisions(
            itemRevision As Integer,
            layoutRevision As Integer,
            modeCode As Integer) As Integer

            Dim value = 17L
            value = value * 31L Xor CUInt(Math.Max(0, itemRevision))
            value = value And &H7FFFFFFFL
            value = value * 31L Xor CUInt(Math.Max(0, layoutRevision))
            value = value And &H7FFFFFFFL
            value = value * 31L Xor CUInt(Math.Max(0, modeCode))

            Return CInt(value And &H7FFFFFFFL)
        End Function

        ''' <summary>
        ''' Same mixing as CombineRevisions with a different seed, over four inputs; the column
        ''' count is floored at 1 to match the clamping in PrepareLargeIconPlan.
        ''' </summary>
        Private Shared Function CombineLargeIconRevisions(
            itemRevision As Integer,
            layoutRevision As Integer,
            columnCount As Integer,
            itemCount As Integer) As Integer

            Dim value = 29L
            value = value * 31L Xor CUInt(Math.Max(0, itemRevision))
            value = value And &H7FFFFFFFL
            value = value * 31L Xor CUInt(Math.Max(0, layoutRevision))
            value = value And &H7FFFFFFFL
            value = value * 31L Xor CUInt(Math.Max(1, columnCount))
            value = value And &H7FFFFFFFL
            value = value * 31L Xor CUInt(Math.Max(0, itemCount))

            Return CInt(value And &H7FFFFFFFL)
        End Function

    End Class

    ''' <summary>
    ''' One virtual row of the large-icon grid: either a group header that owns one item index, or a
    ''' tile row that covers an inclusive range of item indices.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewLargeIconRowBand
        Friend ReadOnly Property RowIndex As Integer
        Friend ReadOnly Property IsGroupHeader As Boolean
        Friend ReadOnly Property HeaderItemIndex As Integer
        Friend ReadOnly Property FirstItemIndex As Integer
        Friend ReadOnly Property LastItemIndex As Integer
        Friend ReadOnly Property ExtentPx As Single

        Private Sub New(
            rowIndex As Integer,
            isGroupHeader As Boolean,
            headerItemIndex As Integer,
            firstItemIndex As Integer,
            lastItemIndex As Integer,
            extentPx As Single)

            ' The row index is floored at 0 and the extent at 1 px, the same floors the
            ' coordinator applies.
            _RowIndex = Math.Max(0, rowIndex)
            _IsGroupHeader = isGroupHeader
            _HeaderItemIndex = headerItemIndex
            _FirstItemIndex = firstItemIndex
            _LastItemIndex = lastItemIndex
            _ExtentPx = Math.Max(1.0F, extentPx)
        End Sub

        ''' <summary>
        ''' A header, or a band with an invalid range, reports zero items, so hit testing can never
        ''' match a column in it.
        ''' </summary>
        Friend ReadOnly Property ItemCount As Integer
            Get
                If IsGroupHeader OrElse FirstItemIndex < 0 OrElse
                       LastItemIndex < FirstItemIndex Then
                    Return 0
                End If

                Return LastItemIndex - FirstItemIndex + 1
            End Get
        End Property

        ''' <summary>
        ''' Headers use -1 for the first and last item index.
        ''' </summary>
        Friend Shared Function CreateGroupHeader(
            rowIndex As Integer,
            headerItemIndex As Integer,
            extentPx As Single) As DRAVOLIOListViewLargeIconRowBand

            Return New DRAVOLIOListViewLargeIconRowBand(
            rowIndex,
            isGroupHeader:=True,
            headerItemIndex:=Math.Max(0, headerItemIndex),
            firstItemIndex:=-1,
            lastItemIndex:=-1,
            extentPx:=extentPx)
        End Function

        ''' <summary>
        ''' Tile-row indices are floored at 0; the range is inclusive, so first equal to last means
        ''' one tile.
        ''' </summary>
        Friend Shared Function CreateTileRow(
            rowIndex As Integer,
            firstItemIndex As Integer,
            lastItemIndex As Integer,
            extentPx As Single) As DRAVOLIOListViewLargeIconRowBand

            Return New DRAVOLIOListViewLargeIconRowBand(
            rowIndex,
            isGroupHeader:=False,
            headerItemIndex:=-1,
            firstItemIndex:=Math.Max(0, firstItemIndex),
            lastItemIndex:=Math.Max(0, lastItemIndex),
            extentPx:=extentPx)
        End Function
    End Class

End Namespace
