' Holds selection state, the selection slide animation and the geometry helpers that map item
' indices to pixels. Selection is stored either as a Guid, for items with a non-empty IconId, or
' as an item reference otherwise. The public setters and clicks set one and clear the other, and
' SelectedIndex and SelectedItem are derived from whichever is set. Both selection fields are
' assigned only in SetSelectionInternal, which starts the animation from the old index to the new
' one, scrolls the new one into view and may raise SelectionChanged. Tile rectangles and hit tests
' read geometry cached by the last render, so before a first render they return empty results, and
' the measurement functions answer the layout contracts from intrinsic metrics and the same grid
' computation used to paint.
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTileBox
    Inherits DRAVOLIOControlBase

#Region "Layout Helpers"
    ' --- Selection ---
    Private _selectedId As Guid = Guid.Empty
    Private _selectedRef As DRAVOLIOTileItem = Nothing

    ''' <summary>
    ''' The runner for the selection slide; it is Nothing when no animation is running.
    ''' </summary>
    Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' The item indices the highlight slides between; both are -1 when no motion is set up.
    ''' </summary>
    Private _selectionMotionFromIndex As Integer = -1
    Private _selectionMotionToIndex As Integer = -1
    ''' <summary>
    ''' Animation progress from 0 to 1, where 1 means the highlight sits on the selected tile.
    ''' </summary>
    Private _selectionMotionProgress As Single = 1.0F
    Private _hasSelectionMotion As Boolean

    Public Property SelectedId() As Guid
        Get
            Return _selectedId
        End Get
        Set(value As Guid)
            ' Also runs when Guid.Empty is assigned while a reference selection exists, so
            ' assigning Guid.Empty clears either kind. An id that no item carries is still stored,
            ' and SelectedIndex then reads -1.
            If value <> _selectedId OrElse (value = Guid.Empty AndAlso _selectedRef IsNot Nothing) Then
                SetSelectionInternal(value, Nothing)
            End If
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            If _selectedId <> Guid.Empty Then
                ' FindIndexById scans linearly and returns the first match, so duplicate ids
                ' resolve to the lowest index.
                Return FindIndexById(_selectedId)
            ElseIf _selectedRef Is Nothing Then
                Return -1
            Else
                Return _items.IndexOf(_selectedRef)
            End If
        End Get
        Set(value As Integer)
            ' Out-of-range values, -1 included, clear the selection.
            If value < 0 OrElse value >= _items.Count Then
                SetSelectionInternal(Guid.Empty, Nothing)
            Else
                Dim item = _items(value)
                If item Is Nothing Then
                    SetSelectionInternal(Guid.Empty, Nothing)
                ElseIf item.IconId <> Guid.Empty Then
                    SetSelectionInternal(item.IconId, Nothing)
                Else
                    SetSelectionInternal(Guid.Empty, item)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedItem As DRAVOLIOTileItem
        Get
            If _selectedId <> Guid.Empty Then
                Dim i = FindIndexById(_selectedId)
                ' When an id is stored but no item carries it, the result is Nothing; _selectedRef
                ' is not consulted.
                Return If(i >= 0 AndAlso i < _items.Count, _items(i), Nothing)
            End If
            Return _selectedRef
        End Get
    End Property

    Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTileBox
        SelectedIndex = index
        Return Me
    End Function

    Public Function WithSelectedId(id As Guid) As DRAVOLIOTileBox
        SelectedId = id
        Return Me
    End Function

    Public Function ClearSelection() As DRAVOLIOTileBox
        SelectedIndex = -1
        Return Me
    End Function

    Private Sub SetSelectionInternal(id As Guid, refItem As DRAVOLIOTileItem, Optional raiseChanged As Boolean = True, Optional invalidate As Boolean = True)
        ' Captured before either field changes, so the animation knows where the highlight starts.
        Dim previousSelectedIndex As Integer = SelectedIndex
        Dim changed As Boolean = False
        If id <> _selectedId Then
            _selectedId = id
            changed = True
        End If
        If Not ReferenceEquals(refItem, _selectedRef) Then
            _selectedRef = refItem
            changed = True
        End If
        ' On a change the steps run in this order: animation, scroll into view, cache dirty,
        ' event, repaint. Handlers therefore see the new selection already scrolled into view
        ' whenever layout geometry exists.
        If changed Then
            StartSelectionMotion(previousSelectedIndex, SelectedIndex)
            EnsureSelectionVisible()
            MarkFrameCacheDirty()
            If raiseChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
            If invalidate Then
                InvalidateVisual()
            End If
        End If
    End Sub

    Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
        StopSelectionMotion()
        ' Only a move between two distinct valid indices animates: a first selection (previous -1)
        ' or a clear (next -1) snaps straight to progress 1.
        If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
            Return
        End If

        _selectionMotionFromIndex = previousIndex
        _selectionMotionToIndex = nextIndex
        _selectionMotionProgress = 0.0F
        _hasSelectionMotion = True

        Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
        ' When the motion system declines to animate, completion runs at once so the state matches
        ' a finished slide.
        If Not plan.ShouldAnimate Then
            CompleteSelectionMotionFrame(Nothing)
            Return
        End If

        ' The runner calls SafeInvalidate to repaint, ApplySelectionMotionFrame on each frame and
        ' CompleteSelectionMotionFrame at the end.
        _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            "DRAVOLIOTileBox.TileSelection",
            plan,
            AddressOf SafeInvalidate,
            AddressOf ApplySelectionMotionFrame,
            AddressOf CompleteSelectionMotionFrame,
            Nothing)
        _selectionMotionRunner.Start()
    End Sub

    Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        ' Frame values are clamped before they become progress, which keeps
        ' DrawSelectionMotionTile's interpolation between its two rects.
        _selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        MarkFrameCacheDirty()
        InvalidateVisual()
    End Sub

    Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        ' Settling at 1 and dropping the runner turns IsSelectionMotionActive false, so the grid
        ' draws the selected tile itself again.
        _selectionMotionProgress = 1.0F
        _hasSelectionMotion = False
        _selectionMotionRunner = Nothing
        MarkFrameCacheDirty()
        InvalidateVisual()
    End Sub

    Private Sub StopSelectionMotion()
        ' The runner is disposed before the fields are cleared. This runs before each new
        ' animation and on collection changes, layout resets, detach and dispose.
        If _selectionMotionRunner IsNot Nothing Then
            _selectionMotionRunner.Dispose()
            _selectionMotionRunner = Nothing
        End If
        _hasSelectionMotion = False
        _selectionMotionProgress = 1.0F
        _selectionMotionFromIndex = -1
        _selectionMotionToIndex = -1
    End Sub

    Private Function IsSelectionMotionActive() As Boolean
        Return _hasSelectionMotion AndAlso _selectionMotionRunner IsNot Nothing AndAlso _selectionMotionRunner.IsRunning
    End Function

    Private Function IsTileSelected(item As DRAVOLIOTileItem) As Boolean
        If item Is Nothing Then Return False
        ' While the slide runs toward the current selection, no grid tile is drawn selected;
        ' DrawSelectionMotionTile paints the moving highlight instead.
        If IsSelectionMotionActive() AndAlso SelectedIndex >= 0 AndAlso SelectedIndex = _selectionMotionToIndex Then Return False
        If item.IconId <> Guid.Empty AndAlso _selectedId <> Guid.Empty Then Return item.IconId = _selectedId
        If item.IconId = Guid.Empty AndAlso _selectedRef IsNot Nothing Then Return ReferenceEquals(item, _selectedRef)
        Return False
    End Function

    Private Function FindIndexById(id As Guid) As Integer
        ' Guid.Empty never matches, even though items without an id carry Guid.Empty.
        If id = Guid.Empty Then Return -1
        For i As Integer = 0 To _items.Count - 1
            Dim item = _items(i)
            If item IsNot Nothing AndAlso item.IconId = id Then
                Return i
            End If
        Next
        Return -1
    End Function

    ' --- Autoscroll to current selection ---
    Private Sub EnsureSelectionVisible()
        ' Needs geometry from a completed render; before that, selecting does not scroll.
        If _scroll Is Nothing OrElse _lastCols <= 0 OrElse _rowStepPx <= 0F Then Return
        Dim index As Integer = -1
        If _selectedId <> Guid.Empty Then
            index = FindIndexById(_selectedId)
        ElseIf _selectedRef IsNot Nothing Then
            index = _items.IndexOf(_selectedRef)
        End If
        If index >= 0 Then
            ' The coordinator turns the item index, column count, current offset and viewport
            ' height into a target offset with Nearest alignment, and the adapter is moved there.
            Dim request = _virtualization.CreateScrollToItemRequest(
                index,
                _lastCols,
                _scroll.Offset,
                Math.Max(0F, _scrollHost.Height),
                DRAVOLIOVirtualizationAlignment.Nearest)
            _scroll.ScrollToOffset(request.TargetOffsetPx)
        End If
    End Sub
#End Region

#Region "Layout / Bounds"
    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOTileBox
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTileBox
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOTileBox
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTileBox
        Return SetBounds(x, y, width, height)
    End Function

#End Region

    ''' <summary>
    ''' Places the tile index in a row-major grid. With 5 columns, index 12 lands in row 2, column
    ''' 2, so left is the work left plus the content pad plus 2 × (footprint + gap X), for example 2
    ''' × (86 + 12) = 196, and top subtracts the scroll offset. The tile is a _lastTileSize square,
    ''' smaller than the footprint, which includes the shadow pad.
    ''' </summary>
    Private Function ComputeTileRect(index As Integer, offsetY As Single) As SKRect
        If index < 0 OrElse index >= _items.Count Then Return SKRect.Empty
        ' A zero row step or column count means no render has laid out the grid yet, so no rect
        ' exists.
        If _lastCols <= 0 OrElse _rowStepPx <= 0F OrElse _lastTileSize <= 1.0F Then Return SKRect.Empty
        If _lastWork.IsEmpty Then Return SKRect.Empty

        Dim columnCount As Integer = Math.Max(1, _lastCols)
        Dim rowIndex As Integer = index \ columnCount
        Dim columnIndex As Integer = index Mod columnCount
        Dim left As Single = _workLeftPx + _contentLeftPadPx + (columnIndex * (_lastFoot + _lastGapX))
        Dim top As Single = _workTopPx + _contentTopPadPx + (rowIndex * _rowStepPx) - offsetY

        Return New SKRect(left, top, left + _lastTileSize, top + _lastTileSize)
    End Function

    Private Function HitTestIndex(ptPx As SKPoint) As Integer
        Dim itemCount As Integer = _items.Count
        If itemCount <= 0 Then Return -1
        If _lastWork.IsEmpty Then Return -1
        If _lastCols <= 0 OrElse _rowStepPx <= 0F Then Return -1

        Dim scrollOffset As Single = If(_scroll Is Nothing, 0F, _scroll.Offset)
        ' A NaN, infinite or negative offset is treated as 0, the same way RenderCore treats it.
        If Single.IsNaN(scrollOffset) OrElse Single.IsInfinity(scrollOffset) OrElse scrollOffset < 0F Then scrollOffset = 0F
        If Not _lastWork.Contains(ptPx.X, ptPx.Y) Then Return -1

        ' The coordinator picks a candidate from the grid stride, and then the exact tile rect
        ' confirms the hit, so points in gaps or shadow padding return -1.
        Dim index As Integer = _virtualization.ResolveGridHitIndex(ptPx, _lastWork, _workLeftPx + _contentLeftPadPx, _workTopPx + _contentTopPadPx, _lastFoot + _lastGapX, _rowStepPx, scrollOffset, _lastCols, itemCount)
        If index < 0 OrElse index >= itemCount Then Return -1

        Dim rect As SKRect = ComputeTileRect(index, scrollOffset)
        If rect.IsEmpty Then Return -1
        If Not rect.Contains(ptPx.X, ptPx.Y) Then Return -1

        Return index
    End Function

    ''' <summary>
    ''' Prefers the cached row step and, when none exists, falls back to footprint plus gap Y (86 +
    ''' 12 = 98 with the defaults). The result is floored at 24 pixels per DPI unit, so at DPI 2
    ''' anything under 48 becomes 48.
    ''' </summary>
    Private Function ComputeRowStepPx(ctx As DRAVOLIOThemeContext) As Single
        Dim dpi As Single = Privarex.UI.General.PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
        Dim stepPx As Single = _rowStepPx
        If stepPx <= 0F OrElse Single.IsNaN(stepPx) OrElse Single.IsInfinity(stepPx) Then
            Dim footprint As Single = Math.Max(1.0F, _lastFoot)
            Dim gapY As Single = Math.Max(0.0F, _lastGapY)
            stepPx = footprint + gapY
        End If
        Dim minimumStep As Single = 24.0F * dpi
        If stepPx < minimumStep Then stepPx = minimumStep
        Return stepPx
    End Function

    Private Sub ResetLayoutCache()
        ' Restores the field initializer defaults. The zero row step makes ComputeTileRect and
        ' HitTestIndex return empty results until the next render with items.
        StopSelectionMotion()
        _lastWork = SKRect.Empty
        _lastCols = 1
        _lastRows = 0
        _lastTileSize = 80.0F
        _lastShadowPad = 3.0F
        _lastFoot = 86.0F
        _lastGapX = 12.0F
        _lastGapY = 12.0F
        _lastContentH = 0F
        _rowStepPx = 0F
        _contentTopPadPx = 0F
        _contentLeftPadPx = 0F
        _workTopPx = 0F
        _workLeftPx = 0F
        _lastHost = SKRect.Empty
        _lastContent = SKRect.Empty
        _scrollHost = SKRect.Empty
        _lastVirtualizationPlan = Nothing
    End Sub

    Private Sub MarkTileLayoutChanged()
        ' Wraps to 0 like the collection revision, and the cached plan is dropped so the next
        ' render rebuilds it.
        If _layoutRevision = Integer.MaxValue Then
            _layoutRevision = 0
        Else
            _layoutRevision += 1
        End If
        _lastVirtualizationPlan = Nothing
    End Sub

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Preferred and minimum sizes both come from MeasureIntrinsicSize; a Nothing measure
        ' context becomes unlimited space at scale 1.
        Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
        Return MeasureIntrinsicSize(sizeContext, MyBase.SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
        Return MeasureIntrinsicSize(sizeContext, MyBase.SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' The desired size depends only on the item count and the available size, not on the
        ' cached render geometry.
        Dim preferredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTileBoxDesiredSize(_items.Count, safeContext.AvailableSize)
        Return DRAVOLIOSizeResolver.FromMeasured(
            preferredSize,
            DRAVOLIOIntrinsicControlSizeMetrics.ResolveTileBoxMinimumSize(),
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            safeContext,
            True,
            True,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTileBoxContentInset(),
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTileBoxVisualOverflowInset(),
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    ''' <summary>
    ''' Runs the paint-time grid layout in device pixels, then converts the height back. A 300 × 200
    ''' viewport at DPI 1.5 is laid out as 450 × 300 px, and a 900 px content height returns 300
    ''' wide by 600 tall.
    ''' </summary>
    Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
        Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim safeViewportSize As SKSize = ResolveSafeViewportSize(safeContext, viewportSize)
        Dim plan = DRAVOLIOTileBoxLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(safeContext.IntegrationContext, safeViewportSize, MyBase.SizeIntent, DRAVOLIOTileBoxLayoutPlan.Thresholds))
        ' A missing plan or a non-positive DPI falls back to scale 1.
        Dim scale As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
        Dim contentBounds As New SKRect(0.0F, 0.0F, safeViewportSize.Width * scale, safeViewportSize.Height * scale)
        Dim metrics = IconGridLayout_Size80_EqualSpace.Compute(contentBounds, scale, _items.Count, plan)
        ' No content height yields SKSize.Empty rather than a zero-height size.
        If metrics.ContentH <= 0.0F Then Return SKSize.Empty
        Return New SKSize(safeViewportSize.Width, metrics.ContentH / scale)
    End Function

    Private Function ResolveIntrinsicViewportSize(context As DRAVOLIOSizeContext) As SKSize
        Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveTileBoxDesiredSize(_items.Count, safeContext.AvailableSize)
    End Function

    Private Shared Function ResolveSafeViewportSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize
        Dim width As Single = viewportSize.Width
        Dim height As Single = viewportSize.Height
        ' Each NaN, infinite or non-positive dimension falls back to the finite, positive
        ' available size, and otherwise to 360 wide or 240 tall.
        If Single.IsNaN(width) OrElse Single.IsInfinity(width) OrElse width <= 0F Then
            width = If(context.AvailableSize.Width > 0F AndAlso Not Single.IsInfinity(context.AvailableSize.Width), context.AvailableSize.Width, 360.0F)
        End If
        If Single.IsNaN(height) OrElse Single.IsInfinity(height) OrElse height <= 0F Then
            height = If(context.AvailableSize.Height > 0F AndAlso Not Single.IsInfinity(context.AvailableSize.Height), context.AvailableSize.Height, 240.0F)
        End If
        Return New SKSize(width, height)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.[Default], 1.0F, DirectCast(Nothing, DRAVOLIOThemeContext))
        End If

        Return context.ToSizeContext()
    End Function

End Class
End Namespace
