' Paints the tree each frame. It computes a layout plan and rail metrics, rebuilds a stale
' projection, asks the virtualization coordinator which rows are in view, and caches their hit
' geometry in _lastRows for the input handlers. Visual rows are derived from that cache with
' per-row state and icons. During a selection motion, one extra selected row, interpolated between
' the old and new positions, is appended last.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOTreeView

        ''' <summary>
        ''' Bounds of 1 px or less draw nothing and keep the previous frame's caches. A collapsed
        ''' layout plan clears rows and rects so hit testing finds nothing.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            EnsureRuntime(ctx)

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastHostRectPx = pixelBounds
            _lastLayoutPlan = DRAVOLIOTreeViewLayoutPlan.Create(ctx, pixelBounds, SizeIntent, _rowHeightDip, _nodeIconSizeDip, _iconSizeMode)
            If _lastLayoutPlan IsNot Nothing AndAlso _lastLayoutPlan.IsCollapsed Then
                _lastRows.Clear()
                _lastContentRectPx = SKRect.Empty
                _lastRailRectPx = SKRect.Empty
                Return
            End If
            Dim metrics = ScrollRailPolicy.Build(pixelBounds, dpi)
            _lastContentRectPx = metrics.ContentRect
            _lastRailRectPx = metrics.RailRect

            EnsureFlattenedProjection()

            Dim rowH = ResolveRowHeightPx(dpi)
            Dim realizationPlan = EnsureTreeVirtualizationPlan(ctx, rowH)

            ' The total scroll extent includes both paddings, e.g. 5 + 20 rows × 36 px + 5 = 730
            ' px.
            Dim totalH = ResolveContentTopPaddingPx(dpi) + If(realizationPlan IsNot Nothing, realizationPlan.TotalExtentPx, 0.0F) + ResolveContentBottomPaddingPx(dpi)

            If _scroll IsNot Nothing Then
                _scroll.Update(_lastRailRectPx, dpi, totalH)
            End If

            ' Rows are built after the adapter update, because their positions use the adapter's
            ' current offset.
            BuildVisibleRows(ctx, rowH)

            Dim visualRows As List(Of DRAVOLIOTreeRenderer.TreeRowVisual) = BuildVisualRows(dpi)

            _renderer.Render(canvas, ctx, _lastHostRectPx, _lastContentRectPx, _lastRailRectPx, visualRows, _scroll, _scrollInteraction.IsHover)
        End Sub

        ''' <summary>
        ''' Each row is placed at content top + top padding − scroll offset + request offset. With
        ''' top 0, padding 5, offset 100 and request offset 108, y = 13. Requests outside the
        ''' flattened list and rows ending above the content are skipped, and the loop stops at the
        ''' first row starting below the content bottom.
        ''' </summary>
        Private Sub BuildVisibleRows(ctx As DRAVOLIOThemeContext, rowH As Single)
            _lastRows.Clear()
            If _scroll Is Nothing Then Return

            Dim visible = _flattened
            If visible Is Nothing OrElse visible.Count = 0 Then Return

            Dim contentInner = _lastContentRectPx
            If contentInner.Width <= 1.0F OrElse contentInner.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim topPaddingPx = ResolveContentTopPaddingPx(dpi)
            Dim scrollOffsetPx = ResolveScrollOffsetPx()
            Dim realizationPlan = EnsureTreeVirtualizationPlan(ctx, rowH)
            If realizationPlan Is Nothing OrElse realizationPlan.IsEmpty Then Return

            For Each request As DRAVOLIOVirtualizationItemRequest In realizationPlan.Requests
                Dim index As Integer = request.Index
                If index < 0 OrElse index >= visible.Count Then Continue For

                Dim y As Single = contentInner.Top + topPaddingPx - scrollOffsetPx + request.OffsetPx
                Dim rowHeight As Single = Math.Max(1.0F, request.ExtentPx)

                If y + rowHeight < contentInner.Top Then Continue For
                If y > contentInner.Bottom Then Exit For

                Dim entry = visible(index)
                Dim rowMetrics = ListRowLayout.BuildRowMetrics(_rowContract, contentInner, y, rowHeight, dpi, index, visible.Count)
                Dim hit = DRAVOLIOTreeHitTestService.BuildRowHitInfo(entry, index, rowMetrics, dpi, _showNodeIcons, ResolveNodeIconSizeDip(), _iconSizeMode)
                _lastRows.Add(hit)
            Next
        End Sub

        ''' <summary>
        ''' Builds one visual per cached row with its resolved state, then appends the motion
        ''' overlay at the end.
        ''' </summary>
        Private Function BuildVisualRows(dpi As Single) As List(Of DRAVOLIOTreeRenderer.TreeRowVisual)
            Dim result As New List(Of DRAVOLIOTreeRenderer.TreeRowVisual)(_lastRows.Count)
            For Each row In _lastRows
                Dim state As DRAVOLIOTreeRenderer.TreeRowState = ResolveRowState(row.Node)

                result.Add(BuildTreeRowVisual(row, state, dpi))
            Next

            AppendSelectionMotionVisual(result, dpi)
            Return result
        End Function

        Private Function BuildTreeRowVisual(r As DRAVOLIOTreeHitTestService.TreeRowHitInfo, state As DRAVOLIOTreeRenderer.TreeRowState, dpi As Single) As DRAVOLIOTreeRenderer.TreeRowVisual
            Dim rowMetrics As New ListRowLayout.RowMetrics With {
                .SlotRect = r.BodyRect,
                .BodyRect = r.BodyRect,
                .TextRect = r.TextRect,
                .RadiusPx = Privarex.UI.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_rowContract, r.BodyRect, dpi)
            }

            Dim nodeIcon As DRAVOLIOIconResult = Nothing
            If _showNodeIcons Then
                nodeIcon = DRAVOLIOTreeIconService.ResolveNodeIcon(r.Node, _iconResolver, ResolveNodeIconSizeDip(), dpi)
            End If

            Return New DRAVOLIOTreeRenderer.TreeRowVisual With {
                .Index = r.Index,
                .Node = r.Node,
                .Depth = r.Depth,
                .Metrics = rowMetrics,
                .ExpanderRect = r.ExpanderRect,
                .TextRect = r.TextRect,
                .HasExpander = r.HasExpander,
                .IconRect = r.IconRect,
                .Icon = nodeIcon,
                .State = state
            }
        End Function

        ''' <summary>
        ''' At least one endpoint must be in view; a missing endpoint is replaced by the other so
        ''' the highlight stays put. Only the rectangles are interpolated, while the other fields
        ''' come from the destination row. From top 40 to top 100 at progress 0.5 gives top 70.
        ''' </summary>
        Private Sub AppendSelectionMotionVisual(result As List(Of DRAVOLIOTreeRenderer.TreeRowVisual), dpi As Single)
            If result Is Nothing OrElse Not IsSelectionMotionActive() OrElse _lastRows Is Nothing OrElse _lastRows.Count <= 0 Then Return

            Dim fromRow = FindVisibleRowForNode(_selectionMotionFromNode)
            Dim toRow = FindVisibleRowForNode(_selectionMotionToNode)
            If Not fromRow.HasValue AndAlso Not toRow.HasValue Then Return
            If Not fromRow.HasValue Then fromRow = toRow
            If Not toRow.HasValue Then toRow = fromRow

            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)
            Dim fromHit = fromRow.Value
            Dim toHit = toRow.Value
            Dim interpolated = toHit
            interpolated.BodyRect = LerpRect(fromHit.BodyRect, toHit.BodyRect, progress)
            interpolated.TextRect = LerpRect(fromHit.TextRect, toHit.TextRect, progress)
            interpolated.ExpanderRect = LerpRect(fromHit.ExpanderRect, toHit.ExpanderRect, progress)
            interpolated.IconRect = LerpRect(fromHit.IconRect, toHit.IconRect, progress)
            result.Add(BuildTreeRowVisual(interpolated, DRAVOLIOTreeRenderer.TreeRowState.Selected, dpi))
        End Sub

        ''' <summary>
        ''' Returns the first cached row for the node by reference, or Nothing when the node is not
        ''' among the rows built by the last render.
        ''' </summary>
        Private Function FindVisibleRowForNode(node As DRAVOLIOTreeNode) As Nullable(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo)
            If node Is Nothing OrElse _lastRows Is Nothing Then Return Nothing

            For Each row In _lastRows
                If ReferenceEquals(row.Node, node) Then Return row
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Interpolates each edge linearly with clamped progress; t = 0 gives the from rect and t =
        ''' 1 the to rect.
        ''' </summary>
        Private Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            Dim t = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(
                fromRect.Left + ((toRect.Left - fromRect.Left) * t),
                fromRect.Top + ((toRect.Top - fromRect.Top) * t),
                fromRect.Right + ((toRect.Right - fromRect.Right) * t),
                fromRect.Bottom + ((toRect.Bottom - fromRect.Bottom) * t))
        End Function

    End Class

End Namespace
