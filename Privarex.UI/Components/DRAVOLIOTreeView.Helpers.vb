' Supplies the tree view's shared geometry and state helpers. These cover pixel paddings, row
' height and icon size, each taken from the last layout plan with DIP-based fallbacks, plus a
' sanitized scroll offset and a flattened projection of visible nodes that is rebuilt only when a
' revision counter moves. Rendering, hit testing and scroll-to-selection convert between the
' absolute scroll offset and a projection offset that leaves out the top padding, so the
' virtualization coordinator works in row space only. A selection change runs a short motion
' timeline whose progress later drives a sliding highlight between rows. Intrinsic measurement
' gives content height as padding plus row height times visible rows, and content width from the
' widest indented label.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Input
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Performance
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Virtualization

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOTreeView

        ''' <summary>
        ''' Uses the padding from the plan computed during the last Render. Before the first render
        ''' it falls back to 5 DIP scaled by the sanitized DPI, e.g. 10 px at DPI 2.0.
        ''' </summary>
        Private Function ResolveContentTopPaddingPx(dpi As Single) As Single
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.TopPaddingPx
            Return Math.Max(0.0F, 5.0F * PixelSnap.SafeDpi(dpi))
        End Function

        ''' <summary>
        ''' Mirrors the top-padding fallback so content height stays symmetric before any layout
        ''' plan exists.
        ''' </summary>
        Private Function ResolveContentBottomPaddingPx(dpi As Single) As Single
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.BottomPaddingPx
            Return Math.Max(0.0F, 5.0F * PixelSnap.SafeDpi(dpi))
        End Function

        ''' <summary>
        ''' Returns a usable offset or 0. A missing adapter, a negative, NaN or infinite value, or
        ''' an exception from the adapter all map to 0, so later arithmetic never works with an
        ''' unusable offset.
        ''' </summary>
        Private Function ResolveScrollOffsetPx() As Single
            If _scroll Is Nothing Then Return 0.0F
            Try
                Dim offset As Single = _scroll.Offset
                If offset < 0.0F OrElse Single.IsNaN(offset) OrElse Single.IsInfinity(offset) Then
                    Return 0.0F
                End If
                Return offset
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(ResolveScrollOffsetPx), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.Helpers.vb", 52)
                Return 0.0F
            End Try
        End Function

        ''' <summary>
        ''' The layout plan value wins; otherwise the stored size is clamped to the range allowed by
        ''' the current icon size mode.
        ''' </summary>
        Private Function ResolveNodeIconSizeDip() As Single
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.NodeIconSizeDip
            Return CollectionTokens.ClampIconSizeDip(_nodeIconSizeDip, _iconSizeMode)
        End Function

        ''' <summary>
        ''' The fallback keeps rows at least 28 DIP tall. For example, a 24 DIP setting at DPI 1.5
        ''' yields max(42, 36) = 42 px.
        ''' </summary>
        Private Function ResolveRowHeightPx(dpi As Single) As Single
            Dim safeDpi = PixelSnap.SafeDpi(dpi)
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.RowHeightPx
            Return Math.Max(28.0F * safeDpi, _rowHeightDip * safeDpi)
        End Function

        ''' <summary>
        ''' Creates or refreshes the renderer and scroll adapter from a theme context. Every input
        ''' and render entry calls this first, so both exist before use; a null context changes
        ''' nothing.
        ''' </summary>
        Private Sub EnsureRuntime(ctx As DRAVOLIOThemeContext)
            If ctx Is Nothing Then Return

            ' The renderer is bound to one typography instance, so a different Typography
            ' reference (compared by reference, not value) replaces it. A failure while disposing
            ' the old renderer is swallowed so the replacement still happens.
            If _renderer Is Nothing OrElse Not ReferenceEquals(_lastTypography, ctx.Typography) Then
                Try
                    _renderer?.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, NameOf(EnsureRuntime), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.Helpers.vb", 80)
                End Try

                _renderer = New DRAVOLIOTreeRenderer(ctx.Typography, _rowContract)
                _lastTypography = ctx.Typography
            End If

            ' The adapter is created once, with InvalidateVisual as its repaint callback and
            ' PostTreeScrollRepeatToUiThread for its repeat clock; later calls only push the new
            ' theme context into it.
            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F, AddressOf PostTreeScrollRepeatToUiThread)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If
        End Sub

        ''' <summary>
        ''' Marshals the adapter's repeat action to the UI thread through the bound runtime
        ''' services. It returns False when there is no action or no services are bound yet, so
        ''' repeats do not fire before BindControlRuntimeServices.
        ''' </summary>
        Private Function PostTreeScrollRepeatToUiThread(action As Action) As Boolean
            If action Is Nothing Then Return False
            Dim services = _runtimeServices
            If services Is Nothing Then
                Return False
            End If
            Return services.PostToUiThread(action, NameOf(DRAVOLIOTreeView) & ".ScrollRepeatClock")
        End Function

        ''' <summary>
        ''' Precedence is Disabled, then Pressed, then the motion target row, then Selected, then
        ''' Hover, then Normal. While the selection motion runs, the destination row is drawn as
        ''' Hover or Normal rather than Selected, because AppendSelectionMotionVisual draws the
        ''' moving selected highlight over it.
        ''' </summary>
        Private Function ResolveRowState(node As DRAVOLIOTreeNode) As DRAVOLIOTreeRenderer.TreeRowState
            If Not Enabled Then Return DRAVOLIOTreeRenderer.TreeRowState.Disabled
            If ReferenceEquals(node, _interaction.PressedNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Pressed
            If IsSelectionMotionActive() AndAlso ReferenceEquals(node, _selectionMotionToNode) Then
                If ReferenceEquals(node, _interaction.HoverNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Hover
                Return DRAVOLIOTreeRenderer.TreeRowState.Normal
            End If
            If _selection.IsSelected(node) Then Return DRAVOLIOTreeRenderer.TreeRowState.Selected
            If ReferenceEquals(node, _interaction.HoverNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Hover
            Return DRAVOLIOTreeRenderer.TreeRowState.Normal
        End Function

        ''' <summary>
        ''' Any running motion is stopped first so only one timeline exists. No motion starts when
        ''' either end is missing or both ends are the same node, such as a first selection or a
        ''' cleared selection.
        ''' </summary>
        Private Sub StartSelectionMotion(previousNode As DRAVOLIOTreeNode, nextNode As DRAVOLIOTreeNode)
            StopSelectionMotion()

            If previousNode Is Nothing OrElse nextNode Is Nothing OrElse ReferenceEquals(previousNode, nextNode) Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F
                Return
            End If

            _selectionMotionFromNode = previousNode
            _selectionMotionToNode = nextNode
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            ' When the motion system decides not to animate, the completion handler runs at once,
            ' so the state ends at progress 1 with the motion flag cleared.
            Dim transition = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            If Not transition.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints, feeds each frame to ApplySelectionMotionFrame and calls
            ' CompleteSelectionMotionFrame at the end. It is kept in a field so
            ' StopSelectionMotion can dispose it.
            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOTreeView.RowSelection",
                transition,
                AddressOf InvalidateVisual,
                AddressOf ApplySelectionMotionFrame,
                AddressOf CompleteSelectionMotionFrame,
                Nothing)
            _selectionMotionRunner.Start()
        End Sub

        ''' <summary>
        ''' Stores the clamped frame value as progress (0 at the old row, 1 at the new one) and
        ''' repaints; a null frame is ignored.
        ''' </summary>
        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Ends the motion whether the runner calls it or StartSelectionMotion calls it directly
        ''' with Nothing. The endpoint nodes stay assigned but are ignored once the flag is cleared.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Disposes the runner and resets every motion field, so an interrupted slide ends at its
        ''' destination with no leftover endpoints.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If
            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            _selectionMotionFromNode = Nothing
            _selectionMotionToNode = Nothing
        End Sub

        ''' <summary>
        ''' Requires the flag, a runner and a running runner, so a finished or disposed timeline
        ''' never counts as active.
        ''' </summary>
        Private Function IsSelectionMotionActive() As Boolean
            Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' Tries a fast path first: the coordinator maps the point to a visible index, and the
        ''' cached row with that index is accepted only if its body contains the point. Otherwise
        ''' the hit-test service scans all cached rows. It returns Nothing when the last render
        ''' built no rows.
        ''' </summary>
        Private Function HitTestRow(ptPx As SKPoint) As Nullable(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo)
            If _lastRows Is Nothing OrElse _lastRows.Count = 0 Then
                Return Nothing
            End If

            ' DPI defaults to 1.0 when no host context is available.
            Dim dpi = PixelSnap.SafeDpi(TryGetContextDpi().GetValueOrDefault(1.0F))
            Dim visibleIndex = _treeVirtualization.ResolveVisibleHitIndex(ptPx, _lastContentRectPx, ResolveVisibleProjectionOffsetPx(dpi))
            If visibleIndex >= 0 Then
                For Each row In _lastRows
                    If row.Index = visibleIndex AndAlso row.BodyRect.Contains(ptPx.X, ptPx.Y) Then
                        Return row
                    End If
                Next
            End If

            Return DRAVOLIOTreeHitTestService.HitTestRow(_lastRows, ptPx)
        End Function

        ''' <summary>
        ''' Linear search by reference identity, so distinct nodes with equal text are never
        ''' confused. Returns -1 for null inputs or when the node is absent.
        ''' </summary>
        Private Function IndexOfNode(items As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry), node As DRAVOLIOTreeNode) As Integer
            If items Is Nothing OrElse node Is Nothing Then Return -1
            For i As Integer = 0 To items.Count - 1
                If ReferenceEquals(items(i).Node, node) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Scrolls the selected node into view with nearest alignment, which moves only as far as
        ''' needed. It exits quietly when there is no adapter, no selection, no virtualization plan,
        ''' or when the selection is not in the flattened projection (for example under a collapsed
        ''' parent).
        ''' </summary>
        Private Sub EnsureSelectedVisible()
            If _scroll Is Nothing Then Return

            Dim selected = _selection.SelectedNode
            If selected Is Nothing Then Return

            Dim visible = EnsureFlattenedProjection()
            If visible Is Nothing OrElse visible.Count = 0 Then Return

            Dim selectedIndex = IndexOfNode(visible, selected)
            If selectedIndex < 0 Then Return

            Dim dpi = PixelSnap.SafeDpi(TryGetContextDpi().GetValueOrDefault(1.0F))
            Dim rowH = ResolveRowHeightPx(dpi)
            Dim ctx = TryGetThemeContext()
            ' The plan must be prepared with the current row count and height before the
            ' coordinator can compute a target offset for an index.
            If EnsureTreeVirtualizationPlan(ctx, rowH) Is Nothing Then Return

            Dim currentScrollOffsetPx = ResolveScrollOffsetPx()
            Dim topPaddingPx = ResolveContentTopPaddingPx(dpi)
            ' The request is computed in projection space, against the content viewport height,
            ' and is then converted back to an absolute adapter offset.
            Dim request = _treeVirtualization.CreateScrollToVisibleIndexRequest(selectedIndex, ResolveVisibleProjectionOffsetPx(dpi), Math.Max(0.0F, _lastContentRectPx.Height), DRAVOLIOVirtualizationAlignment.Nearest)
            _scroll.ScrollToOffset(ResolveAbsoluteScrollOffsetFromTreeRequest(request, currentScrollOffsetPx, topPaddingPx))
        End Sub

        Private Function TryGetContextDpi() As Nullable(Of Single)
            Dim currentHost As ThemeHost = Me.Host
            If currentHost Is Nothing Then Return Nothing

            Try
                Dim ctx = currentHost.Context
                If ctx Is Nothing Then Return Nothing
                Return ctx.Dpi
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(TryGetContextDpi), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.Helpers.vb", 251)
                Return Nothing
            End Try
        End Function

        Private Function TryGetThemeContext() As DRAVOLIOThemeContext
            Dim currentHost As ThemeHost = Me.Host
            If currentHost Is Nothing Then Return Nothing

            Try
                Return currentHost.Context
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(TryGetThemeContext), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\Tree\Core\DRAVOLIOTreeView.Helpers.vb", 263)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gives the coordinator the row count, a row height of at least 1 px, the last content
        ''' rect and the projection offset. It also passes a structure revision and a row-metrics
        ''' revision, so the plan can be rebuilt when either changes. Context DPI is preferred over
        ''' host DPI.
        ''' </summary>
        Private Function EnsureTreeVirtualizationPlan(ctx As DRAVOLIOThemeContext, rowHeightPx As Single) As DRAVOLIOVirtualizationRealizationPlan
            Dim visible = EnsureFlattenedProjection()
            Dim dpi = PixelSnap.SafeDpi(If(ctx IsNot Nothing, ctx.Dpi, TryGetContextDpi().GetValueOrDefault(1.0F)))
            Return _treeVirtualization.PrepareVisibleProjectionPlan(ctx, If(visible IsNot Nothing, visible.Count, 0), Math.Max(1.0F, rowHeightPx), _lastContentRectPx, ResolveVisibleProjectionOffsetPx(dpi), _treeProjectionRevision, ResolveTreeVirtualizationLayoutRevision(rowHeightPx))
        End Function

        ''' <summary>
        ''' The projection offset is the scroll offset minus the top padding, floored at 0. With 5
        ''' px padding, an offset of 3 px gives 0 and an offset of 105 px gives 100.
        ''' </summary>
        Private Function ResolveVisibleProjectionOffsetPx(dpi As Single) As Single
            Return Math.Max(0.0F, ResolveScrollOffsetPx() - ResolveContentTopPaddingPx(dpi))
        End Function

        ''' <summary>
        ''' Returns the current absolute offset unchanged when there is no request, or when the
        ''' target is within 0.001 px of the current tree offset, so no needless scroll happens.
        ''' Otherwise it adds the top padding back: padding 5 and target 240 give an absolute offset
        ''' of 245.
        ''' </summary>
        Private Function ResolveAbsoluteScrollOffsetFromTreeRequest(request As DRAVOLIOVirtualizationScrollRequest, currentScrollOffsetPx As Single, topPaddingPx As Single) As Single
            If request Is Nothing Then Return Math.Max(0.0F, currentScrollOffsetPx)

            Dim currentTreeOffset = Math.Max(0.0F, currentScrollOffsetPx - topPaddingPx)
            If Math.Abs(request.TargetOffsetPx - currentTreeOffset) < 0.001F Then
                Return Math.Max(0.0F, currentScrollOffsetPx)
            End If

            Return Math.Max(0.0F, topPaddingPx + request.TargetOffsetPx)
        End Function

        ''' <summary>
        ''' Packs row metrics into one non-negative integer. Row height in hundredths of a pixel,
        ''' clamped to 0..32767, is combined by Xor with the mode value shifted left by 8 and the
        ''' icon flag shifted left by 16, then masked to drop the sign bit. A 36 px row contributes
        ''' 3600.
        ''' </summary>
        Private Function ResolveTreeVirtualizationLayoutRevision(rowHeightPx As Single) As Integer
            Dim y = CInt(Math.Max(0.0R, Math.Min(32767.0R, Math.Round(DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowHeightPx) * 100.0R))))
            Dim mode = CInt(_iconSizeMode)
            Dim icons = If(_showNodeIcons, 1, 0)
            Return (y Xor (mode << 8) Xor (icons << 16)) And Integer.MaxValue
        End Function

        ''' <summary>
        ''' Rebuilds the flattened list only when its revision differs from the tree revision.
        ''' Cached rows are cleared at the same time because their indices refer to the old
        ''' projection.
        ''' </summary>
        Private Function EnsureFlattenedProjection() As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)
            If _flattened Is Nothing OrElse _flattenedProjectionRevision <> _treeProjectionRevision Then
                _flattened = _layout.Flatten(_nodes)
                _flattenedProjectionRevision = _treeProjectionRevision
                _lastRows.Clear()
            End If

            Return _flattened
        End Function

        ''' <summary>
        ''' Wraps from Integer.MaxValue to 1 to avoid overflow. Setting the flattened revision to -1
        ''' forces the next EnsureFlattenedProjection call to rebuild even if the two counters
        ''' happen to match.
        ''' </summary>
        Private Sub IncrementTreeProjectionRevision()
            If _treeProjectionRevision = Integer.MaxValue Then
                _treeProjectionRevision = 1
            Else
                _treeProjectionRevision += 1
            End If

            _flattenedProjectionRevision = -1
        End Sub

        Private Sub CancelScrollInteraction()
            _scrollInteraction.Cancel(_scroll)
        End Sub

        Private Sub ResetClickMemory()
            _doubleClick.Reset()
        End Sub

        ''' <summary>
        ''' The preferred size is the DesiredSize of the shared intrinsic measurement under the
        ''' control's SizeIntent; a null measure context becomes an unbounded default.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function GetPreferredLayoutSize_Interface(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        ''' <summary>
        ''' The minimum size comes from the same measurement as the preferred size.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function GetMinLayoutSize_Interface(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' Measures a viewport from the available width and the visible row count, then derives the
        ''' scroll content size. The resolver combines preferred, minimum and an unbounded maximum
        ''' with the tree content inset and a 6-unit visual overflow inset.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim visible = EnsureFlattenedProjection()
            Dim viewport = ResolveIntrinsicViewportSize(sizeContext, visible.Count)
            Dim content = GetDesiredScrollContentSize(sizeContext, viewport)
            Dim preferred = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTreeDesiredSize(viewport, content)
            Dim minimum = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTreeMinimumSize()
            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTreeContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(6.0F),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function MeasureIntrinsicSize_Interface(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' Builds a layout plan for the given viewport and converts its pixel metrics back to DIP
        ''' by dividing by the plan's DPI. A 42 px row at DPI 1.5 is 28 DIP; with 10 visible rows
        ''' and 5 DIP paddings the height is 5 + 280 + 5 = 290. Without a plan it uses max(28, row
        ''' height) and 5 DIP paddings.
        ''' </summary>
        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim visible = EnsureFlattenedProjection()
            Dim layoutPlan = DRAVOLIOTreeViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(sizeContext.IntegrationContext, viewportSize, SizeIntent, DRAVOLIOTreeViewLayoutPlan.Thresholds), _rowHeightDip, _nodeIconSizeDip, _iconSizeMode)
            ' A missing plan or a non-positive DPI falls back to 1.0, so the divisions below never
            ' divide by zero.
            Dim dpi = If(layoutPlan Is Nothing OrElse layoutPlan.Dpi <= 0.0F, 1.0F, layoutPlan.Dpi)
            Dim rowHeightDip = If(layoutPlan Is Nothing, Math.Max(28.0F, _rowHeightDip), layoutPlan.RowHeightPx / dpi)
            Dim topPaddingDip = If(layoutPlan Is Nothing, 5.0F, layoutPlan.TopPaddingPx / dpi)
            Dim bottomPaddingDip = If(layoutPlan Is Nothing, 5.0F, layoutPlan.BottomPaddingPx / dpi)
            Dim totalHdip = topPaddingDip + rowHeightDip * Math.Max(0, visible.Count) + bottomPaddingDip
            Dim contentWidth = ResolveTreeContentWidth(sizeContext, visible)
            Return New SKSize(contentWidth, totalHdip)
        End Function

        Private Function GetDesiredScrollContentSize_Interface(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
            Return GetDesiredScrollContentSize(context, viewportSize)
        End Function

        Private Function ResolveIntrinsicViewportSize(context As DRAVOLIOSizeContext, visibleCount As Integer) As SKSize
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveTreeViewportSize(context.AvailableSize.Width, visibleCount, _rowHeightDip)
        End Function

        ''' <summary>
        ''' A null measure context becomes an unbounded size context with default density, scale 1
        ''' and no theme context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.[Default], 1.0F, CType(Nothing, DRAVOLIOThemeContext))
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Width is the widest row, never below 80. Each row adds an 8 margin, 16 per depth level,
        ''' a 16 expander, a 6 gap, the icon size plus 6 when icons show, the text width, and an 8
        ''' margin. Depth 2, icons off and text 100 give 8+32+16+6+100+8 = 170.
        ''' </summary>
        Private Function ResolveTreeContentWidth(context As DRAVOLIOSizeContext, visible As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)) As Single
            Dim width = 80.0F
            If visible Is Nothing Then Return width

            For Each entry In visible
                ' Entries without a node add nothing to the width.
                If entry.Node Is Nothing Then Continue For

                Dim textSize = DRAVOLIOLayoutTextMeasureGateway.Measure(context.IntegrationContext, entry.Node.Text, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, Single.PositiveInfinity, False)
                Dim indentW = Math.Max(0, entry.Depth) * 16.0F
                Dim iconW = If(_showNodeIcons, _nodeIconSizeDip + 6.0F, 0.0F)
                width = Math.Max(width, 8.0F + indentW + 16.0F + 6.0F + iconW + textSize.Size.Width + 8.0F)
            Next

            Return width
        End Function

    End Class

End Namespace
