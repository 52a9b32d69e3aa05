' Draws the list view onto a Skia canvas for each frame. Render works out the host, surface,
' header, rail, content and row viewport rectangles and caches them in fields. It then updates the
' scroll adapter and draws, in order, the container chrome, the content for the current view mode,
' the inline rename editor and the scroll rail. The List and Details row painters read those
' cached rectangles and walk a virtualization realization plan, placing each request at its plan
' offset minus the scroll offset, and draw group-header items as separate inline rows. Row colors
' come from the theme's list row families, chosen by the row's interaction state, and a selection
' overlay moves the selected background between two item indices.
Imports Privarex.UI.Composition
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Components.SearchBox
Imports Privarex.UI.Components.Toast
Imports Privarex.UI.Components.TreeView
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Runtime
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOListView
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract
        Implements IMASLayoutParticipant
        Implements IMASControlRuntimeServicesConsumer

        ' ------------------------------------------------------------------
        '  Render
        ' ------------------------------------------------------------------

        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            ' Drawing is skipped when there is nothing to draw on or no theme context, and also
            ' when the bounds are one pixel or less in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The runtime is set up from the current context before any geometry or scroll state
            ' is touched in this frame.
            EnsureRuntime(ctx)

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            ' The pixel bounds are snapped through the interaction-ring metrics, and the snapped
            ' rect is cached. This rect, not pixelBounds, is the one that later feeds the layout
            ' plan, the Standalone shadow and the container surface.
            Dim surfaceMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            _lastHostRectPx = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, surfaceMetrics)

            ' Snapping can shrink a borderline rect, so the size check is repeated on the snapped
            ' result.
            If _lastHostRectPx.Width <= 1.0F OrElse _lastHostRectPx.Height <= 1.0F Then Return

            ' The layout plan is rebuilt every frame from the snapped host rect and the current
            ' DIP settings. Row heights, header height and surface padding are all read from this
            ' cached plan later.
            _lastLayoutPlan = DRAVOLIOListViewLayoutPlan.Create(ctx, _lastHostRectPx, SizeIntent, _viewMode, _rowHeightDip, _headerHeightDip, _itemIconSizeDip)

            ' When the plan is collapsed, every cached rect is cleared, so later readers see empty
            ' geometry instead of the previous frame's. Nothing is drawn in this case, not even
            ' the container.
            If _lastLayoutPlan IsNot Nothing AndAlso _lastLayoutPlan.IsCollapsed Then
                _lastHeaderRectPx = SKRect.Empty
                _lastRowsViewportPx = SKRect.Empty
                _lastContentRectPx = SKRect.Empty
                _lastRailRectPx = SKRect.Empty
                Return
            End If

            ' This rect is the host rect inset by the padding for the chrome mode, and everything
            ' below it is measured inside it.
            Dim surfaceRectPx As SKRect = ResolveViewportHostRect(_lastHostRectPx, dpi, _lastLayoutPlan)
            If surfaceRectPx.Width <= 1.0F OrElse surfaceRectPx.Height <= 1.0F Then Return

            ' A header strip is reserved only in Details mode with at least one column. In every
            ' other case the rows start right at the surface top.
            Dim headerHeightPx As Single = 0.0F
            If _viewMode = DRAVOLIOListViewMode.Details AndAlso _columns.Count > 0 AndAlso _lastLayoutPlan IsNot Nothing Then
                headerHeightPx = _lastLayoutPlan.HeaderHeightPx
            End If

            ' V5: scroll rail and row viewport stay inside the host edge that clips the last row.
            Dim listViewportPx As SKRect = New SKRect(surfaceRectPx.Left, surfaceRectPx.Top + headerHeightPx, surfaceRectPx.Right, surfaceRectPx.Bottom)
            ' The list viewport is the surface minus the header strip, and it is the area shared
            ' by the rows and the scroll rail.
            If listViewportPx.Width <= 1.0F OrElse listViewportPx.Height <= 1.0F Then Return

            ' The rail policy splits the list viewport into a rail rect and a content rect, and
            ' both are cached for drawing and for the checks made later.
            Dim scrollMetrics As ScrollRailPolicy.Metrics = ScrollRailPolicy.Build(listViewportPx, dpi)
            _lastRailRectPx = scrollMetrics.RailRect
            _lastContentRectPx = scrollMetrics.ContentRect

            ' Rows viewport: content rect minus the header strip.
            If headerHeightPx > 0.0F Then
                ' The header spans only the content rect's width, so it stays aligned with the
                ' column rects built from the row viewport. In both branches the row viewport is
                ' the content rect, because the header height was already taken out of the list
                ' viewport.
                _lastHeaderRectPx = New SKRect(scrollMetrics.ContentRect.Left, surfaceRectPx.Top, scrollMetrics.ContentRect.Right, surfaceRectPx.Top + headerHeightPx)
                _lastRowsViewportPx = scrollMetrics.ContentRect
            Else
                _lastHeaderRectPx = SKRect.Empty
                _lastRowsViewportPx = scrollMetrics.ContentRect
            End If

            ' Update the scroll adapter with content height.
            Dim contentHeightPx As Single = ResolveViewContentHeight(ctx, dpi)
            ' The scroll adapter is given the list viewport and the content height estimated from
            ' the view mode. In the shared linear mode, and in the large-icon mode, the
            ' realization plan is then refreshed and its extent replaces the local height.
            If _scroll IsNot Nothing Then
                _scroll.Update(listViewportPx, dpi, contentHeightPx)
                If IsSharedLinearVirtualizationMode() Then
                    contentHeightPx = RefreshListViewVirtualizationPlan(ctx, dpi)
                ElseIf DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLargeIconController(_viewMode) Then
                    ' Large icon recomputes geometry but stays on SkiaScroll until the large screen promotion opens.
                    Dim largePlan As DRAVOLIOVirtualizationRealizationPlan = RefreshLargeIconVirtualizationPlan(ctx, dpi)
                    If largePlan IsNot Nothing Then contentHeightPx = largePlan.TotalExtentPx
                End If
            End If

            ' The container is drawn before any content, so rows, headers and items paint over the
            ' surface and its shadow.
            DrawContainer(canvas, ctx, dpi)

            ' Content per ViewMode.
            Select Case _viewMode
                ' Only Details mode draws a header. List mode and any mode not named here fall
                ' through to the plain list rows.
                Case DRAVOLIOListViewMode.Details
                    DrawHeader(canvas, ctx, dpi)
                    DrawDetailsRows(canvas, ctx, dpi)
                Case DRAVOLIOListViewMode.LargeIcon
                    DrawLargeIconItems(canvas, ctx, dpi)
                Case DRAVOLIOListViewMode.Tiles
                    DrawTileItems(canvas, ctx, dpi)
                Case Else
                    DrawListRows(canvas, ctx, dpi)
            End Select

            ' V1: inline editor draws above rows for all modes, before the scroll rail.
            DrawInlineRenameEditor(canvas, ctx, dpi)

            ' The rail is drawn last so it stays above the rows and the inline editor. It is
            ' skipped when the rail rect is degenerate, and its hover look comes from the scroll
            ' interaction state.
            If _scroll IsNot Nothing AndAlso _lastRailRectPx.Width > 1.0F AndAlso _lastRailRectPx.Height > 1.0F Then
                _scroll.Draw(canvas, _scrollInteraction.IsHover)
            End If
        End Sub

        ''' <summary>
        ''' Embedded mode and any other non-transparent mode both inset by the plan's surface
        ''' padding, or by 8 DIP when no plan exists. For example, with no plan at dpi 1.5 the inset
        ''' is 12 px per side, so a 300x200 host becomes 276x176 before half-pixel snapping.
        ''' </summary>
        Private Function ResolveViewportHostRect(ByVal surfaceRect As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOListViewLayoutPlan) As SKRect
            If surfaceRect.Width <= 1.0F OrElse surfaceRect.Height <= 1.0F Then Return SKRect.Empty

            Dim contentPadding As Single
            Select Case _chromeMode
                Case DRAVOLIOListViewChromeMode.Embedded
                    contentPadding = If(plan IsNot Nothing, plan.SurfacePaddingPx, 8.0F * dpi)
                Case DRAVOLIOListViewChromeMode.Transparent
                    contentPadding = 0.0F
                Case Else
                    contentPadding = If(plan IsNot Nothing, plan.SurfacePaddingPx, 8.0F * dpi)
            End Select

            ' Zero padding, which is always the case in Transparent mode, falls back to the same
            ' ring-snapped base rect that Render uses for the host.
            If contentPadding <= 0.0F Then
                Dim surfaceMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
                Return DRAVOLIOSurfaceInteractionRing.SnapBaseRect(surfaceRect, surfaceMetrics)
            End If
            Return PixelSnap.SnapRectHalf(PixelSnap.InsetAll(surfaceRect, contentPadding))
        End Function

        ''' <summary>
        ''' Transparent mode draws no chrome at all.
        ''' </summary>
        Private Sub DrawContainer(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single)
            If _chromeMode = DRAVOLIOListViewChromeMode.Transparent Then Return

            Dim theme As IMASAppTheme = ctx.Theme
            ' A theme without a frame surface family draws no container at all, not even the Standalone
            ' shadow.
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(theme).FrameSurface Is Nothing Then Return
            ' The frame surface family is fetched again here after the null check above. The
            ' foundation surface may still be missing, in which case only the shadow is skipped.
            Dim surfaceTheme As IMASFrameSurfaceTheme = DRAVOLIOAppThemeContracts.Families(theme).FrameSurface
            Dim foundationTheme As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(theme).Surface

            ' The shadow is drawn before the surface so the surface covers its inner part; only
            ' Standalone mode gets one.
            If _chromeMode = DRAVOLIOListViewChromeMode.Standalone AndAlso foundationTheme IsNot Nothing Then
                _shadow.DrawLayeredShadow(canvas, _lastHostRectPx, _contract, dpi, foundationTheme)
            End If

            ' Embedded mode stops here. Since the shadow is limited to Standalone mode, an
            ' embedded list draws no container of its own.
            If _chromeMode = DRAVOLIOListViewChromeMode.Embedded Then Return

            ' The corner radius is resolved from the same snapped host rect that the shadow used,
            ' so the shadow and the surface line up.
            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, _lastHostRectPx, dpi)
            ' The switchable viewport card surface is tried first. Only when it reports that it
            ' did not draw does the regular frame surface draw, with Level5 strength for both
            ' frame arguments.
            If _surface.TryDrawSwitchableViewportCardSurface(canvas, ctx, _lastHostRectPx, radiusPx, dpi, 1.0F) Then Return
            _surface.Draw(canvas, _lastHostRectPx, radiusPx, dpi, surfaceTheme, DRAVOLIOSurfaceFrameStrength.Level5, DRAVOLIOSurfaceFrameStrength.Level5)
        End Sub

        ' ------------------------------------------------------------------
        '  List rows (ViewMode = List)
        ' ------------------------------------------------------------------
        Private Sub DrawListRows(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single)
            ' Rows need both the row painter and the scroll adapter. An empty item list or a
            ' degenerate row viewport draws nothing.
            If _rowPainter Is Nothing OrElse _scroll Is Nothing Then Return
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return
            If _items.Count <= 0 Then Return

            ' The canvas state is saved before clipping and restored in Finally, so the rounded
            ' clip cannot leak into the editor or rail drawing, even if a row throws.
            Dim clipSave As Integer = canvas.Save()
            Try
                Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, _lastRowsViewportPx, dpi)
                Using clipPath As New SKRoundRect()
                    ' All four corners get the same radius, taken from the row viewport, and the
                    ' clip is antialiased so the corner pixels blend smoothly.
                    clipPath.SetRectRadii(_lastRowsViewportPx, New SKPoint() {New SKPoint(radiusPx, radiusPx), New SKPoint(radiusPx, radiusPx), New SKPoint(radiusPx, radiusPx), New SKPoint(radiusPx, radiusPx)})
                    canvas.ClipRoundRect(clipPath, SKClipOperation.Intersect, True)
                End Using

                Dim realization As DRAVOLIOVirtualizationRealizationPlan = EnsureListViewVirtualizationPlan(ctx, dpi)
                Dim scrollOffsetPx As Single = ResolveScrollOffsetPx()
                For Each request As DRAVOLIOVirtualizationItemRequest In realization.Requests
                    Dim itemIndex As Integer = request.Index
                    ' Plan indices are checked against the current item count, so a plan built for
                    ' a longer list skips indices that no longer exist.
                    If itemIndex < 0 OrElse itemIndex >= _items.Count Then Continue For

                    Dim item As DRAVOLIOListViewItem = _items(itemIndex)
                    Dim extentPx As Single = Math.Max(1.0F, request.ExtentPx)
                    ' For example, with a viewport top of 100, a scroll offset of 250, a request
                    ' offset of 240 and an extent of 32, itemTop is 90. The row ends at 122, so it
                    ' is drawn and clipped at 100. With a request offset of 200 instead, the row
                    ' ends at 82 and is skipped.
                    Dim itemTop As Single = _lastRowsViewportPx.Top - scrollOffsetPx + request.OffsetPx
                    If itemTop + extentPx < _lastRowsViewportPx.Top Then Continue For
                    ' The loop stops at the first row that starts below the viewport. This leaves
                    ' out no visible rows only when the requests come in ascending offset order.
                    If itemTop > _lastRowsViewportPx.Bottom Then Exit For

                    ' Group header row: render inline instead of a regular row.
                    If item IsNot Nothing AndAlso item.IsGroupHeader Then
                        Dim headerRect As New SKRect(_lastRowsViewportPx.Left, itemTop, _lastRowsViewportPx.Right, itemTop + extentPx)
                        DrawGroupHeaderRow(canvas, ctx, dpi, headerRect, item.Text)
                        Continue For
                    End If

                    ' The visual row state is mapped to the interaction state enum that the row
                    ' painter and the row contract take.
                    Dim rowState As DRAVOLIOVisualInteractionState = ResolveRowState(itemIndex)
                    Dim rowInteractionState As DRAVOLIOInteractionState = ResolveRowDRAVOLIOInteractionState(rowState)
                    Dim rowMetrics As ListRowLayout.RowMetrics = ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, itemTop, extentPx, dpi, itemIndex, _items.Count)
                    _rowPainter.DrawRow(canvas, ctx, rowMetrics, dpi, GetItemText(itemIndex), rowInteractionState, _rowContract)
                Next
                ' The selection overlay is drawn after all rows and inside the same clip, so the
                ' animated selection covers the row backgrounds but never spills past the viewport
                ' edges.
                DrawSelectionMotionOverlay(canvas, ctx, dpi)
            Finally
                canvas.RestoreToCount(clipSave)
            End Try
        End Sub

        ''' <summary>
        ''' Details rows use a plain rectangular clip rather than the rounded one used for list
        ''' rows. The column rects are built once per frame and shared by every row.
        ''' </summary>
        Private Sub DrawDetailsRows(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single)
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return
            If _scroll Is Nothing OrElse _items.Count <= 0 Then Return

            Dim columnsPx As List(Of SKRect) = BuildColumnRects(_lastRowsViewportPx, dpi)
            Dim realization As DRAVOLIOVirtualizationRealizationPlan = EnsureListViewVirtualizationPlan(ctx, dpi)
            ' An empty or missing plan returns before the canvas is saved, so there is nothing to
            ' restore.
            If realization Is Nothing OrElse realization.IsEmpty Then Return
            Dim scrollOffsetPx As Single = ResolveScrollOffsetPx()
            Dim clipSave As Integer = canvas.Save()
            Try
                canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, True)
                For Each r As DRAVOLIOVirtualizationItemRequest In realization.Requests
                    Dim idx As Integer = r.Index
                    If idx < 0 OrElse idx >= _items.Count Then Continue For

                    Dim item As DRAVOLIOListViewItem = _items(idx)
                    Dim rowH As Single = Math.Max(1.0F, r.ExtentPx)
                    Dim itemTop As Single = _lastRowsViewportPx.Top - scrollOffsetPx + r.OffsetPx
                    If itemTop + rowH < _lastRowsViewportPx.Top Then Continue For
                    If itemTop > _lastRowsViewportPx.Bottom Then Exit For

                    ' Group headers span the full viewport width and ignore the columns. Every
                    ' other row gets a background first and then its cells on top.
                    If item IsNot Nothing AndAlso item.IsGroupHeader Then
                        Dim headerRect As New SKRect(_lastRowsViewportPx.Left, itemTop, _lastRowsViewportPx.Right, itemTop + rowH)
                        DrawGroupHeaderRow(canvas, ctx, dpi, headerRect, item.Text)
                    Else
                        Dim rowState As DRAVOLIOVisualInteractionState = ResolveRowState(idx)
                        Dim rowMetrics As ListRowLayout.RowMetrics = ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, itemTop, rowH, dpi, idx, _items.Count)
                        DrawDetailsRowBackground(canvas, ctx, dpi, rowMetrics, rowState)
                        DrawDetailsRowCells(canvas, ctx, dpi, rowMetrics, columnsPx, item)
                    End If
                Next
                DrawSelectionMotionOverlay(canvas, ctx, dpi)
            Finally
                canvas.RestoreToCount(clipSave)
            End Try
        End Sub

        ''' <summary>
        ''' This overlay only draws while selection motion is active, and it needs a usable row
        ''' viewport to place the rectangles in.
        ''' </summary>
        Private Sub DrawSelectionMotionOverlay(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse Not IsSelectionMotionActive() Then Return
            If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then Return

            Dim fromRectPx As SKRect = SKRect.Empty
            Dim toRectPx As SKRect = SKRect.Empty
            Dim hasFromRect As Boolean = TryResolveSelectionMotionRectPx(_selectionMotionFromIndex, dpi, fromRectPx)
            Dim hasToRect As Boolean = TryResolveSelectionMotionRectPx(_selectionMotionToIndex, dpi, toRectPx)
            If Not hasFromRect AndAlso Not hasToRect Then Return

            ' When only one end of the motion can be resolved, both ends use it, so the overlay
            ' holds still instead of moving in from an empty rect.
            If Not hasFromRect Then fromRectPx = toRectPx
            If Not hasToRect Then toRectPx = fromRectPx

            Dim animatedRectPx As SKRect = LerpRect(fromRectPx, toRectPx, _selectionMotionProgress)
            If animatedRectPx.Width <= 1.0F OrElse animatedRectPx.Height <= 1.0F Then Return

            ' Large-icon mode draws the moving selection with the large-icon item background.
            ' Every other mode, List included, uses the details row background.
            If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                DrawLargeIconItemBackground(canvas, ctx, dpi, animatedRectPx, DRAVOLIOVisualInteractionState.Selected)
                Return
            End If

            ' The target index is clamped to zero or more before it is passed as the row index for
            ' the metrics. Height is kept at 1 px or more, as it is for real rows.
            Dim animatedMetrics As ListRowLayout.RowMetrics = ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, animatedRectPx.Top, Math.Max(1.0F, animatedRectPx.Height), dpi, Math.Max(0, _selectionMotionToIndex), _items.Count)
            DrawDetailsRowBackground(canvas, ctx, dpi, animatedMetrics, DRAVOLIOVisualInteractionState.Selected)
        End Sub

        ''' <summary>
        ''' Nothing is drawn when the theme has no list family or no row surface.
        ''' </summary>
        Private Sub DrawDetailsRowBackground(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single, ByVal metrics As ListRowLayout.RowMetrics, ByVal state As DRAVOLIOVisualInteractionState)
            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing Then
                Return
            End If

            Dim rowSurface As DRAVOLIOListRowSurfaceTheme = DRAVOLIOAppThemeContracts.Families(theme).List.RowSurface
            If rowSurface Is Nothing Then Return

            Dim fillBase As SKColor = rowSurface.Fill
            Dim borderBase As SKColor = rowSurface.Border
            ' The base fill and border colors are adjusted for the row state. Either color whose
            ' result has zero alpha is not drawn at all.
            Dim fill As SKColor = ResolveRowFillColor(fillBase, theme, state)
            Dim border As SKColor = ResolveRowBorderColor(borderBase, theme, state)

            If fill.Alpha > 0 Then
                Using fillPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = fill}
                    canvas.DrawRoundRect(metrics.BodyRect, metrics.RadiusPx, metrics.RadiusPx, fillPaint)
                End Using
            End If

            If border.Alpha > 0 Then
                ' The border width is 0.9 DIP but never under 1 px. At dpi 2, for example, it is
                ' 1.8 px.
                Using borderPaint As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 0.9F * dpi), .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .Color = border}
                    canvas.DrawRoundRect(metrics.BodyRect, metrics.RadiusPx, metrics.RadiusPx, borderPaint)
                End Using
            End If
        End Sub

        Private Sub DrawDetailsRowCells(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single, ByVal metrics As ListRowLayout.RowMetrics, ByVal columnsPx As List(Of SKRect), ByVal item As DRAVOLIOListViewItem)
            If item Is Nothing OrElse columnsPx Is Nothing OrElse columnsPx.Count <= 0 Then Return
            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing Then Return
            Dim textTheme As DRAVOLIOListRowTextTheme = DRAVOLIOAppThemeContracts.Families(theme).List.RowText
            If textTheme Is Nothing Then Return
            ' The row state is recovered with a linear IndexOf for each row. An item that is not
            ' in the list gets the Normal state.
            Dim idx As Integer = _items.IndexOf(item)
            Dim rowState As DRAVOLIOVisualInteractionState = If(idx >= 0, ResolveRowState(idx), DRAVOLIOVisualInteractionState.Normal)
            Dim textColor As SKColor = ResolveTextColor(textTheme, theme, rowState)
            For i As Integer = 0 To columnsPx.Count - 1
                Dim cellRect As SKRect = columnsPx(i)
                ' Cell text is inset 8 DIP on each side of the column rect and spans the row body
                ' height.
                Dim textRect As New SKRect(cellRect.Left + 8.0F * dpi, metrics.BodyRect.Top, cellRect.Right - 8.0F * dpi, metrics.BodyRect.Bottom)
                ' Only the first visible column carries the item icon, and its text starts 7 DIP
                ' past the icon's right edge.
                If i = 0 Then
                    Dim iconRect As SKRect = ResolveItemIconRect(textRect, dpi)
                    If iconRect.Width > 1.0F AndAlso iconRect.Height > 1.0F Then
                        DrawItemIcon(canvas, item, iconRect, dpi)
                        textRect = New SKRect(iconRect.Right + 7.0F * dpi, textRect.Top, textRect.Right, textRect.Bottom)
                    End If
                End If
                ' Columns are iterated by visible position. Alignment and cell text come from the
                ' mapped column index, and when the mapping returns -1 the visible index is used
                ' for the text with left alignment.
                Dim actualColumnIndex As Integer = GetActualColumnIndexFromVisibleIndex(i)
                Dim align As TypographyTextPrimitives.TextAlign = TypographyTextPrimitives.TextAlign.Left
                If actualColumnIndex >= 0 AndAlso actualColumnIndex < _columns.Count Then
                    Select Case _columns(actualColumnIndex).TextAlign
                        Case DRAVOLIOListViewColumnTextAlign.Center : align = TypographyTextPrimitives.TextAlign.Center
                        Case DRAVOLIOListViewColumnTextAlign.Right : align = TypographyTextPrimitives.TextAlign.Right
                        Case Else : align = TypographyTextPrimitives.TextAlign.Left
                    End Select
                End If
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.GetCellText(If(actualColumnIndex >= 0, actualColumnIndex, i)), textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.CompactLabel, textColor, align, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                ' Every column except the first gets a faint divider at its left edge. The divider
                ' is snapped to a half pixel so a one-pixel stroke stays crisp, and it is inset 4
                ' DIP from the top and bottom of the row body.
                If i > 0 Then
                    Using divPaint As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.0F * dpi), .Color = DRAVOLIOAppThemeContracts.Families(theme).List.Surface.BorderHairline.WithAlpha(16)}
                        canvas.DrawLine(PixelSnap.SnapHalf(cellRect.Left), metrics.BodyRect.Top + 4.0F * dpi, PixelSnap.SnapHalf(cellRect.Left), metrics.BodyRect.Bottom - 4.0F * dpi, divPaint)
                    End Using
                End If
            Next
        End Sub

        ''' <summary>
        ''' A group header draws its text inset 12 DIP from the sides, with a separator 1 DIP above
        ''' the row bottom that is inset 10 DIP from each side. Null text is drawn as an empty
        ''' string.
        ''' </summary>
        Private Sub DrawGroupHeaderRow(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single, ByVal rowRect As SKRect, ByVal text As String)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(theme).List Is Nothing Then Return

            ' Faint separator line reused under each group header.
            Dim separatorColor As SKColor = DRAVOLIOAppThemeContracts.Families(theme).List.Surface.BorderHairline
            Dim separator As SKColor = separatorColor.WithAlpha(90)
            Dim fill As SKColor = ctx.TextColorTheme.PrimaryText.WithAlpha(190)
            ' Group headers reuse the same typography token as details headers so the
            ' section tag stays consistent across ViewModes (Details + Groups parity).
            Dim textRect As New SKRect(rowRect.Left + 12.0F * dpi, rowRect.Top, rowRect.Right - 12.0F * dpi, rowRect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, If(text, String.Empty), textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.TechnicalTags, fill, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

            Using sepPaint As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.0F * dpi), .Color = separator}
                Dim ySep As Single = PixelSnap.SnapHalf(rowRect.Bottom - 1.0F * dpi)
                canvas.DrawLine(rowRect.Left + 10.0F * dpi, ySep, rowRect.Right - 10.0F * dpi, ySep, sepPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Group-header items use the plan's group header height. Without a plan the fallback is
        ''' Math.Max(28, 30) DIP, which is 30 DIP, or 37.5 px at dpi 1.25.
        ''' </summary>
        Private Function ResolveItemRowHeightPx(ByVal index As Integer, ByVal dpi As Single) As Single
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim baseH As Single

            If index >= 0 AndAlso index < _items.Count AndAlso _items(index) IsNot Nothing AndAlso _items(index).IsGroupHeader Then
                If _lastLayoutPlan IsNot Nothing Then
                    baseH = _lastLayoutPlan.GroupHeaderRowHeightPx
                Else
                    baseH = Math.Max(28.0F * safeDpi, 30.0F * safeDpi)
                End If
            Else
                ' Tiles take their height from the tile helper. Every other mode uses the plan's
                ' row height, or without a plan the larger of 28 DIP and the configured row
                ' height, so 24 DIP at dpi 2 gives 56 px.
                Select Case _viewMode
                    Case DRAVOLIOListViewMode.Tiles
                        baseH = ResolveTileRowHeight(safeDpi)
                    Case Else
                        If _lastLayoutPlan IsNot Nothing Then
                            baseH = _lastLayoutPlan.RowHeightPx
                        Else
                            baseH = Math.Max(28.0F * safeDpi, _rowHeightDip * safeDpi)
                        End If
                End Select
            End If

            Return baseH
        End Function

        ''' <summary>
        ''' A resting row, which maps to Enabled, gets no overlay spec at all. Every other state
        ''' builds one from the shared row contract with the Normal intent.
        ''' </summary>
        Private Shared Function BuildRowOverlaySpec(ByVal rowState As DRAVOLIOVisualInteractionState, ByVal appTheme As IMASAppTheme) As DRAVOLIOVisualInteractionOverlaySpec
            If appTheme Is Nothing Then Return Nothing
            Dim interactionState As DRAVOLIOInteractionState = ResolveRowDRAVOLIOInteractionState(rowState)
            If interactionState = DRAVOLIOInteractionState.Enabled Then Return Nothing
            Return DRAVOLIOInteractionResolver.Build(_rowContract, interactionState, appTheme, DRAVOLIOVisualInteractionIntent.Normal)
        End Function

        ''' <summary>
        ''' Any visual state not listed here, Normal included, maps to Enabled, which callers treat
        ''' as a row with no interaction overlay.
        ''' </summary>
        Private Shared Function ResolveRowDRAVOLIOInteractionState(ByVal rowState As DRAVOLIOVisualInteractionState) As DRAVOLIOInteractionState
            Select Case rowState
                Case DRAVOLIOVisualInteractionState.Hover : Return DRAVOLIOInteractionState.Hovered
                Case DRAVOLIOVisualInteractionState.Pressed : Return DRAVOLIOInteractionState.Pressed
                Case DRAVOLIOVisualInteractionState.Selected : Return DRAVOLIOInteractionState.Selected
                Case DRAVOLIOVisualInteractionState.Focused : Return DRAVOLIOInteractionState.Focused
                Case DRAVOLIOVisualInteractionState.Disabled : Return DRAVOLIOInteractionState.Disabled
                Case Else : Return DRAVOLIOInteractionState.Enabled
            End Select
        End Function

    End Class

End Namespace
