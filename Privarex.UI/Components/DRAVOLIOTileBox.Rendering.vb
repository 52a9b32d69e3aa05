' Paints the tile grid with SkiaSharp and owns the scroll adapter. RenderCore splits the bounds
' into content and scrollbar rail, computes grid metrics and stores them in the geometry fields
' that hit testing and selection scrolling read. It then feeds the adapter the virtual extent,
' asks the virtualization coordinator which rows to realize, and draws only those tiles plus any
' sliding selection highlight inside a clip. The adapter is rebuilt whenever the theme identity
' changes, and its old offset is carried through _pendingScrollOffset for the next render to
' restore. A bitmap frame cache with its own validity checks sits beside this path, and
' MarkFrameCacheDirty is what the rest of the control calls to invalidate it.
Imports System.Linq
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering
Imports Privarex.UI.Virtualization

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTileBox
    Inherits DRAVOLIOControlBase

#Region "Caches & Flags"
    ' --- painters ---
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()

    ' --- pointer state ---
    Private _hoverIndex As Integer = -1
    ''' <summary>
    ''' Item indices, or -1 for none; RenderCore compares them with each tile index to choose the
    ''' hover and pressed looks.
    ''' </summary>
    Private _pressedIndex As Integer = -1

    ' --- tiles/shadow  ---
    Private _tilePainter As DRAVOLIOTileVisualPainter

    ' --- caches layout (per render) ---
    Private _lastWork As SKRect = SKRect.Empty
    ''' <summary>
    ''' Geometry written by RenderCore and read between renders by ComputeTileRect, HitTestIndex,
    ''' EnsureSelectionVisible and ComputeRowStepPx.
    ''' </summary>
    Private _lastCols As Integer = 1
    Private _lastRows As Integer = 0
    Private _lastTileSize As Single = 80.0F
    Private _lastShadowPad As Single = 3.0F
    Private _lastFoot As Single = 86.0F   ' TileSize + 2*ShadowPad
    Private _lastGapX As Single = 12.0F
    Private _lastGapY As Single = 12.0F
    Private _lastContentH As Single = 0F
    ''' <summary>
    ''' Zero until a render lays out the grid; the geometry helpers treat zero as meaning no layout
    ''' yet.
    ''' </summary>
    Private _rowStepPx As Single = 0F
    ''' <summary>
    ''' Offset of the first row and column inside the work rect, equal to gap plus shadow pad, for
    ''' example 12 + 3 = 15 px.
    ''' </summary>
    Private _contentTopPadPx As Single = 0F
    Private _contentLeftPadPx As Single = 0F
    Private _workTopPx As Single = 0F
    Private _workLeftPx As Single = 0F

    ' cache host/content
    Private _lastHost As SKRect = SKRect.Empty
    ''' <summary>
    ''' The content part of the bounds, left of the rail; its Right is the boundary the input
    ''' handlers use to send points to the scrollbar.
    ''' </summary>
    Private _lastContent As SKRect = SKRect.Empty

#End Region

#Region "Render Pipeline"
    Private _scroll As SkiaScrollAdapter
    Private _runtimeServices As DRAVOLIOControlRuntimeServices
    Private _isOverScrollbar As Boolean = False
    ''' <summary>
    ''' Maps the scroll offset and grid shape to the rows to realize, and resolves hit indices and
    ''' scroll targets.
    ''' </summary>
    Private ReadOnly _virtualization As New DRAVOLIOTileGridVirtualizationConsumerCoordinator()
    ''' <summary>
    ''' Both revisions are passed to PrepareGridPlan, so each collection or layout change reaches
    ''' the coordinator as a new value.
    ''' </summary>
    Private _itemCollectionRevision As Integer = 0
    Private _layoutRevision As Integer = 0
    Private _lastVirtualizationPlan As DRAVOLIOVirtualizationRealizationPlan
    ''' <summary>
    ''' Spans the full bounds width but only the work rect's vertical range; its height is the
    ''' viewport used for offset clamping and autoscroll.
    ''' </summary>
    Private _scrollHost As SKRect = SKRect.Empty
    Private _lastLayoutPlan As DRAVOLIOTileBoxLayoutPlan

    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices)
        ' Unbinding cancels any scroll interaction first, since the adapter's repeat callback can
        ' no longer post once the services are Nothing.
        If ReferenceEquals(_runtimeServices, services) Then Return
        If services Is Nothing AndAlso Not _scroll Is Nothing Then
            _scroll.CancelInteraction()
        End If
        _runtimeServices = services
    End Sub

    Private Sub IMASControlRuntimeServicesConsumer_BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        BindControlRuntimeServices(services)
    End Sub

    ''' <summary>
    ''' Given to ScrollFactory as the adapter's way to post repeat work; it returns False while no
    ''' services are bound.
    ''' </summary>
    Private Function PostTileBoxScrollRepeatToUiThread(action As Action) As Boolean
        If action Is Nothing Then Return False
        If _runtimeServices Is Nothing Then Return False
        Return _runtimeServices.PostToUiThread(action, "DRAVOLIOTileBox.ScrollRepeatClock")
    End Function

    ''' <summary>
    ''' The theme identity the current adapter was built for; EnsureScroll compares all four values
    ''' to decide on a rebuild.
    ''' </summary>
    Private _scrollThemeRef As IMASAppTheme = Nothing
    Private _scrollThemeId As String = Nothing
    Private _scrollThemeVersion As Integer = Integer.MinValue
    Private _scrollThemeStamp As Integer = Integer.MinValue
    ''' <summary>
    ''' Offset saved across an adapter rebuild; NaN means nothing is pending.
    ''' </summary>
    Private _pendingScrollOffset As Single = Single.NaN
    Private _cacheBitmap As SKBitmap = Nothing
    Private _cacheDirty As Boolean = True
    Private _cacheBoundsPx As SKRect = SKRect.Empty
    Private _cacheDpi As Single = -1.0F
    Private _cacheItemCount As Integer = -1
    ''' <summary>
    ''' -2 differs from every real index, including -1, so a freshly reset cache never matches.
    ''' </summary>
    Private _cacheHoverIndex As Integer = -2
    Private _cachePressedIndex As Integer = -2
    Private _cacheSelectedIndex As Integer = -2
    Private _cacheScrollOffset100 As Integer = -1
    Private _cacheIsOverScrollbar As Boolean = False
    Private _cacheThemeRef As IMASAppTheme = Nothing
    Private _cacheThemeId As String = Nothing
    Private _cacheThemeVersion As Integer = Integer.MinValue
    Private _cacheThemeStamp As Integer = Integer.MinValue
    ''' <summary>
    ''' Render draws through RenderCore directly and does not consult the frame cache.
    ''' </summary>
    Private Const UseOffscreenFrameCache As Boolean = False

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' Bounds of one pixel or less in either direction paint nothing.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        RenderCore(canvas, ctx, pixelBounds)
    End Sub

    Private Sub RenderCore(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        _contract.AssertConsumable()
        _tileContract.AssertConsumable()
        ' The adapter is rebuilt or refreshed for the current theme before it is sized or drawn.
        EnsureScroll(ctx)
        If _tilePainter Is Nothing Then
            _tilePainter = New DRAVOLIOTileVisualPainter(_primitives, _shadow)
        End If

        Dim dpi As Single = Privarex.UI.General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim itemCount As Integer = _items.Count
        _lastLayoutPlan = DRAVOLIOTileBoxLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
        Dim host As SKRect = pixelBounds
        ' ScrollRailPolicy reserves the rail strip at this DPI, and tiles are laid out in the
        ' remaining content rect.
        Dim content As SKRect = ScrollRailPolicy.Build(host, dpi).ContentRect
        _lastHost = host
        _lastContent = content

        ' With no items the geometry is reset, so hit testing returns -1, and the adapter is
        ' updated to zero extent and drawn without hover.
        If itemCount <= 0 Then
            _hoverIndex = -1
            _pressedIndex = -1
            ResetLayoutCache()
            MarkFrameCacheDirty()
            If _scroll IsNot Nothing Then
                _scrollHost = host
                _scroll.Update(_scrollHost, dpi, 0.0F)
                _scroll.Draw(canvas, False)
            End If
            Return
        End If

        Dim metrics = IconGridLayout_Size80_EqualSpace.Compute(content, dpi, itemCount, _lastLayoutPlan)
        ' A work area under 20 px in either direction draws only the scrollbar, and the geometry
        ' cached by the previous render stays as it was.
        If metrics.WorkRect.IsEmpty OrElse metrics.WorkRect.Width < 20.0F OrElse metrics.WorkRect.Height < 20.0F Then
            If _scroll IsNot Nothing Then
                _scrollHost = host
                _scroll.Update(_scrollHost, dpi, 0.0F)
                _scroll.Draw(canvas, True)
            End If
            Return
        End If

        Dim columnCount As Integer = Math.Max(1, metrics.Cols)
        Dim rowStep As Single = Math.Max(1.0F, metrics.Footprint + metrics.GapY)
        ' The layout revision changes when the work rect, the column count or the row step differs
        ' (the step by 0.001 or more), so the coordinator sees a new layout.
        If _lastWork.IsEmpty OrElse Not _lastWork.Equals(metrics.WorkRect) OrElse _lastCols <> columnCount OrElse Math.Abs(_rowStepPx - rowStep) >= 0.001F Then
            MarkTileLayoutChanged()
        End If

        _lastWork = metrics.WorkRect
        _lastCols = columnCount
        _lastRows = Math.Max(1, metrics.Rows)
        _lastTileSize = metrics.TileSize
        _lastShadowPad = metrics.ShadowPad
        _lastFoot = metrics.Footprint
        _lastGapX = metrics.GapX
        _lastGapY = metrics.GapY
        _lastContentH = metrics.ContentH
        _rowStepPx = rowStep
        _contentTopPadPx = Math.Max(0.0F, metrics.GapY + metrics.ShadowPad)
        _contentLeftPadPx = Math.Max(0.0F, metrics.GapX + metrics.ShadowPad)
        _workTopPx = metrics.WorkRect.Top
        _workLeftPx = metrics.WorkRect.Left

        ' Stale indices from a longer list are dropped: with 10 items, a hover index of 12 becomes
        ' -1.
        If _hoverIndex >= itemCount Then _hoverIndex = -1
        If _pressedIndex >= itemCount Then _pressedIndex = -1

        _scrollHost = New SKRect(host.Left, metrics.WorkRect.Top, host.Right, metrics.WorkRect.Bottom)
        Dim offsetY As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
        If Single.IsNaN(offsetY) OrElse Single.IsInfinity(offsetY) OrElse offsetY < 0.0F Then offsetY = 0.0F

        ' The extent comes from row count and row step. The adapter is updated with it before the
        ' pending offset is restored, so the restore works against the new range.
        Dim extentPx As Single = ResolveTileGridVirtualScrollExtentPx(itemCount, _lastCols, _rowStepPx)
        If _scroll IsNot Nothing Then
            _scroll.Update(_scrollHost, dpi, extentPx)
            RestorePendingScrollOffset()
        End If

        ' Read again after the update and restore, so the frame is drawn at the restored offset.
        offsetY = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
        If Single.IsNaN(offsetY) OrElse Single.IsInfinity(offsetY) OrElse offsetY < 0.0F Then offsetY = 0.0F

        Dim viewportHeight As Single = _scrollHost.Height
        If viewportHeight < 0.0F OrElse Single.IsNaN(viewportHeight) OrElse Single.IsInfinity(viewportHeight) Then viewportHeight = 0.0F
        ' Clamped locally for this frame: an extent of 490 with a 300 px viewport allows at most
        ' 190, and the adapter's own offset is not written here.
        Dim maxOffset As Single = Math.Max(0.0F, extentPx - viewportHeight)
        If offsetY > maxOffset Then offsetY = maxOffset

        _lastVirtualizationPlan = _virtualization.PrepareGridPlan(ctx, itemCount, _lastCols, _rowStepPx, _scrollHost, offsetY, _itemCollectionRevision, _layoutRevision)

        Dim saveCount As Integer = canvas.Save()
        Try
            ' Clipped to the work rect so tiles scrolled partly out of view are cut at its edges
            ' and do not draw over the rail.
            canvas.ClipRect(metrics.WorkRect, SKClipOperation.Intersect, True)
            Dim plan As DRAVOLIOVirtualizationRealizationPlan = _lastVirtualizationPlan
            If plan IsNot Nothing Then
                For Each request As DRAVOLIOVirtualizationItemRequest In plan.Requests
                    ' Each request index names a row, which is expanded here to that row's item
                    ' indices; the item count is passed so the range can stop at the last item.
                    Dim firstIndex As Integer = DRAVOLIOTileGridVirtualizationConsumerCoordinator.ResolveFirstItemIndexForRow(request.Index, _lastCols)
                    Dim lastIndex As Integer = DRAVOLIOTileGridVirtualizationConsumerCoordinator.ResolveLastItemIndexForRow(request.Index, _lastCols, itemCount)
                    If lastIndex >= firstIndex Then
                        For tileIndex As Integer = firstIndex To lastIndex
                            If tileIndex >= 0 AndAlso tileIndex < itemCount Then
                                Dim tileRect As SKRect = ComputeTileRect(tileIndex, offsetY)
                                ' Tiles straddling an edge are still drawn and then cut by the
                                ' clip; only tiles wholly above or below the work rect are
                                ' skipped.
                                If Not tileRect.IsEmpty AndAlso Not (tileRect.Bottom < metrics.WorkRect.Top) AndAlso Not (tileRect.Top > metrics.WorkRect.Bottom) Then
                                    Dim item As DRAVOLIOTileItem = _items(tileIndex)
                                    ' Paint reads the item's stored snapshot and does not invoke a
                                    ' bitmap provider, and a Nothing item draws with the empty
                                    ' snapshot.
                                    Dim bitmap As SKBitmap = If(item IsNot Nothing, item.GetBitmapRenderSnapshot(), DRAVOLIOTileBitmapRenderSnapshot.Empty).TryGetDrawableBitmap()
                                    Dim selected As Boolean = IsTileSelected(item)
                                    _tilePainter.DrawTile(canvas, ctx, _tileContract, tileRect, dpi, 0.0F, tileIndex = _hoverIndex, tileIndex = _pressedIndex, selected, bitmap, Enabled)
                                End If
                            End If
                        Next
                    End If
                Next
                ' Drawn after the grid so the sliding highlight sits on top, still inside the
                ' clip.
                DrawSelectionMotionTile(canvas, ctx, dpi, offsetY)
            End If
        Finally
            ' Restored in Finally so a drawing exception cannot leave the clip on the caller's
            ' canvas.
            canvas.RestoreToCount(saveCount)
        End Try

        If _scroll IsNot Nothing Then
            ' The scrollbar is drawn after the restore, outside the work rect clip.
            _scroll.Draw(canvas, _isOverScrollbar)
        End If
    End Sub

    ''' <summary>
    ''' The extent is row count times row step, with the step floored at 1: 5 rows at 98 px give 490
    ''' px, and an invalid product returns 0.
    ''' </summary>
    Private Shared Function ResolveTileGridVirtualScrollExtentPx(itemCount As Integer, columnCount As Integer, rowExtentPx As Single) As Single
        Dim rowCount As Integer = DRAVOLIOTileGridVirtualizationConsumerCoordinator.ResolveRowCount(itemCount, columnCount)
        If rowCount <= 0 Then Return 0.0F
        Dim rowStep As Single = Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))
        Dim extent As Single = rowCount * rowStep
        If Single.IsNaN(extent) OrElse Single.IsInfinity(extent) OrElse extent < 0.0F Then Return 0.0F
        Return extent
    End Function

    Private Sub DrawSelectionMotionTile(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, dpi As Single, offsetY As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse _tilePainter Is Nothing OrElse Not IsSelectionMotionActive() Then Return

        ' When one endpoint has no rect, for example after the list shrank, the slide collapses
        ' onto the other endpoint.
        Dim fromRect As SKRect = ComputeTileRect(_selectionMotionFromIndex, offsetY)
        Dim toRect As SKRect = ComputeTileRect(_selectionMotionToIndex, offsetY)
        If fromRect.IsEmpty AndAlso toRect.IsEmpty Then Return
        If fromRect.IsEmpty Then fromRect = toRect
        If toRect.IsEmpty Then toRect = fromRect

        Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)
        ' Each edge is interpolated linearly: moving from left 100 to left 298 at progress 0.5
        ' gives left 199.
        Dim motionRect As New SKRect(
            fromRect.Left + (toRect.Left - fromRect.Left) * progress,
            fromRect.Top + (toRect.Top - fromRect.Top) * progress,
            fromRect.Right + (toRect.Right - fromRect.Right) * progress,
            fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * progress)
        ' Skipped when the rect is degenerate or lies wholly above or below the work rect.
        If motionRect.IsEmpty OrElse motionRect.Width <= 1.0F OrElse motionRect.Height <= 1.0F OrElse motionRect.Bottom < _lastWork.Top OrElse motionRect.Top > _lastWork.Bottom Then Return

        Dim item As DRAVOLIOTileItem = Nothing
        If _selectionMotionToIndex >= 0 AndAlso _selectionMotionToIndex < _items.Count Then
            item = _items(_selectionMotionToIndex)
        End If
        Dim bitmap As SKBitmap = If(item IsNot Nothing, item.GetBitmapRenderSnapshot(), DRAVOLIOTileBitmapRenderSnapshot.Empty).TryGetDrawableBitmap()
        ' Drawn as selected with the destination item's bitmap, never as hovered or pressed.
        _tilePainter.DrawTile(canvas, ctx, _tileContract, motionRect, dpi, 0.0F, False, False, True, bitmap, Enabled)
    End Sub

    ''' <summary>
    ''' The cache is valid only when each input that changes the pixels matches the values captured
    ''' by RebuildFrameCache: bounds, DPI, item count, hover, press, selection, rail flag, scroll
    ''' offset and theme identity.
    ''' </summary>
    Private Function CanUseFrameCache(ctx As DRAVOLIOThemeContext, pixelBounds As SKRect, dpi As Single) As Boolean
        If _cacheDirty Then Return False
        If _cacheBitmap Is Nothing Then Return False
        If ctx Is Nothing Then Return False
        If Not _cacheBoundsPx.Equals(pixelBounds) Then Return False
        If Math.Abs(_cacheDpi - dpi) > 0.001F Then Return False
        If _cacheItemCount <> _items.Count Then Return False
        If _cacheHoverIndex <> _hoverIndex Then Return False
        If _cachePressedIndex <> _pressedIndex Then Return False
        If _cacheSelectedIndex <> SelectedIndex Then Return False
        If _cacheIsOverScrollbar <> _isOverScrollbar Then Return False

        Dim scrollOffset100 As Integer = GetScrollOffset100()
        If _cacheScrollOffset100 <> scrollOffset100 Then Return False

        Dim theme As IMASAppTheme = ctx.Theme
        Dim themeId As String = Nothing
        Dim themeVersion As Integer = Integer.MinValue
        Dim themeStamp As Integer = ctx.ThemeStamp
        If theme IsNot Nothing Then
            themeId = If(theme.Id, String.Empty)
            themeVersion = theme.Version
        End If

        If _cacheThemeRef Is Nothing AndAlso theme IsNot Nothing Then Return False
        If Not ReferenceEquals(_cacheThemeRef, theme) Then Return False
        If Not String.Equals(_cacheThemeId, themeId, StringComparison.Ordinal) Then Return False
        If _cacheThemeVersion <> themeVersion Then Return False
        If _cacheThemeStamp <> themeStamp Then Return False
        Return True
    End Function

    Private Sub RebuildFrameCache(ctx As DRAVOLIOThemeContext, pixelBounds As SKRect, dpi As Single)
        ' The bitmap size rounds the bounds up: a 99.7 × 40.2 area gets a 100 × 41 bitmap, and no
        ' size drops below 1 × 1.
        Dim width As Integer = Math.Max(1, CInt(Math.Ceiling(pixelBounds.Width)))
        Dim height As Integer = Math.Max(1, CInt(Math.Ceiling(pixelBounds.Height)))
        DisposeFrameCache()
        Try
            _cacheBitmap = New SKBitmap(width, height, SKColorType.Bgra8888, SKAlphaType.Premul)
            Using cacheCanvas As New SKCanvas(_cacheBitmap)
                cacheCanvas.Clear(SKColors.Transparent)
                ' Translating by the bounds origin lets RenderCore draw with the same pixel
                ' coordinates it uses on the real canvas.
                cacheCanvas.Translate(-pixelBounds.Left, -pixelBounds.Top)
                RenderCore(cacheCanvas, ctx, pixelBounds)
            End Using
            ' Inputs are recorded only after RenderCore succeeds, so CanUseFrameCache compares
            ' against what the bitmap actually shows.
            _cacheBoundsPx = pixelBounds
            _cacheDpi = dpi
            _cacheItemCount = _items.Count
            _cacheHoverIndex = _hoverIndex
            _cachePressedIndex = _pressedIndex
            _cacheSelectedIndex = SelectedIndex
            _cacheScrollOffset100 = GetScrollOffset100()
            _cacheIsOverScrollbar = _isOverScrollbar
            Dim theme As IMASAppTheme = ctx.Theme
            _cacheThemeRef = theme
            _cacheThemeId = If(theme IsNot Nothing, If(theme.Id, String.Empty), Nothing)
            _cacheThemeVersion = If(theme Is Nothing, Integer.MinValue, theme.Version)
            _cacheThemeStamp = ctx.ThemeStamp
            _cacheDirty = False
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
            ' On failure the bitmap is dropped and the cache stays dirty, so the next check
            ' rebuilds it.
            DisposeFrameCache()
            _cacheDirty = True
        End Try
    End Sub

    Private Function GetScrollOffset100() As Integer
        Dim offset As Single = If(_scroll Is Nothing, 0.0F, _scroll.Offset)
        If Single.IsNaN(offset) OrElse Single.IsInfinity(offset) Then offset = 0.0F
        ' The offset is taken in hundredths and rounded to an Integer, so 12.347 becomes 1235 and
        ' differences under half a hundredth do not count as a change.
        Return CInt(offset * 100.0F)
    End Function

    Private Sub MarkFrameCacheDirty()
        _cacheDirty = True
    End Sub

    Private Sub DisposeFrameCache()
        If _cacheBitmap IsNot Nothing Then
            Try
                _cacheBitmap.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            _cacheBitmap = Nothing
        End If
        ' Reset to the same sentinels as the field initializers so no stale capture can validate.
        _cacheBoundsPx = SKRect.Empty
        _cacheDpi = -1.0F
        _cacheItemCount = -1
        _cacheHoverIndex = -2
        _cachePressedIndex = -2
        _cacheSelectedIndex = -2
        _cacheScrollOffset100 = -1
        _cacheIsOverScrollbar = False
        _cacheThemeRef = Nothing
        _cacheThemeId = Nothing
        _cacheThemeVersion = Integer.MinValue
        _cacheThemeStamp = Integer.MinValue
    End Sub

    Private Sub RestorePendingScrollOffset()
        ' Restores only once: the value is cleared before the call, negative offsets become 0, and
        ' the adapter is asked to show a one-pixel range at that offset.
        If _scroll Is Nothing OrElse Single.IsNaN(_pendingScrollOffset) OrElse Single.IsInfinity(_pendingScrollOffset) Then Return
        Dim offset As Single = Math.Max(0.0F, _pendingScrollOffset)
        _pendingScrollOffset = Single.NaN
        Try
            _scroll.EnsureVisible(offset, offset + 1.0F)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
        End Try
    End Sub

    Private Sub EnsureScroll(ctx As DRAVOLIOThemeContext)
        If ctx Is Nothing Then Return

        Dim theme As IMASAppTheme = ctx.Theme
        Dim themeId As String = Nothing
        Dim themeVersion As Integer = Integer.MinValue
        Dim themeStamp As Integer = ctx.ThemeStamp
        If theme IsNot Nothing Then
            ' A theme with a Nothing Id is recorded as an empty string and no theme as Nothing, so
            ' the two compare as different.
            themeId = If(theme.Id, String.Empty)
            themeVersion = theme.Version
        End If

        ' Rebuild when no adapter exists or when the theme reference, id, version or context stamp
        ' changed; otherwise the adapter only receives the new context.
        Dim needsRebuild As Boolean = _scroll Is Nothing OrElse
            (_scrollThemeRef Is Nothing AndAlso theme IsNot Nothing) OrElse
            Not ReferenceEquals(_scrollThemeRef, theme) OrElse
            Not String.Equals(_scrollThemeId, themeId, StringComparison.Ordinal) OrElse
            _scrollThemeVersion <> themeVersion OrElse
            _scrollThemeStamp <> themeStamp

        If Not needsRebuild Then
            If _scroll IsNot Nothing Then
                _scroll.UpdateThemeContext(ctx)
            End If
            Return
        End If

        If _scroll IsNot Nothing Then
            Try
                ' The offset is captured before disposal and restored by RenderCore after the new
                ' adapter receives its extent.
                _pendingScrollOffset = _scroll.Offset
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
                _pendingScrollOffset = Single.NaN
            End Try
            Try
                _scroll.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing)
            End Try
            _scroll = Nothing
        End If

        ' The new adapter repaints through SafeInvalidate and posts repeat work through
        ' PostTileBoxScrollRepeatToUiThread.
        _scroll = ScrollFactory.Create(ctx, AddressOf SafeInvalidate, 10.0F, 36.0F, AddressOf PostTileBoxScrollRepeatToUiThread)
        _scrollThemeRef = theme
        _scrollThemeId = themeId
        _scrollThemeVersion = themeVersion
        _scrollThemeStamp = themeStamp
        MarkFrameCacheDirty()
    End Sub

#End Region

End Class
End Namespace
