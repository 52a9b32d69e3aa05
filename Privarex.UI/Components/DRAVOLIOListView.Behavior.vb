' Routes pointer, wheel and keyboard input for the list view. A mouse down is offered, in priority
' order, to an active inline rename, then (in Details mode) to column resizing and header sorting,
' then to the scrollbar, and finally to context-menu or row-selection handling. Right-click
' handling is split across calls: mouse down records a pending request (index, point, anchor
' rect), mouse up raises the matching context-menu event from that state, and mouse leave discards
' it. Left clicks follow the same pattern through _pressedIndex, which mouse down sets and mouse
' up consumes to detect item activation. Key presses go to the rename editor while it is active;
' otherwise they move the selection across selectable items only.
#Region "Imports"

Imports System
Imports System.Windows.Forms
Imports Privarex.UI.Controls

#End Region

Namespace Components
Partial Public NotInheritable Class DRAVOLIOListView
    Inherits DRAVOLIOControlBase
    Implements Layout.IMASIntrinsicSizeContract, Layout.IMASScrollContentSizeContract
    Implements Composition.IMASLayoutParticipant
    Implements Controls.IMASControlRuntimeServicesConsumer

#Region "Events - Input"

    ''' <summary>
    ''' Returns True when the press was consumed. Each branch that consumes the press also leaves
    ''' _pressedIndex and the resize cursor in a consistent state before returning.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As Theming.DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
        Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(Performance.DRAVOLIOPerformanceConsumerKind.ListView, "DRAVOLIOListView.OnMouseDown")

        EnsureRuntime(ctx)

        ' An active rename sees the press first. A left click outside the editor commits and is
        ' consumed, so it never changes the selection. A right click outside the editor cancels
        ' the rename and returns False, so it falls through to the context-menu handling below.
        If IsInlineRenameActive AndAlso HandleInlineRenameMouseDown(ctx, ptPx, button) Then
            Return True
        End If

        If button = CInt(MouseButtons.Left) Then
            If _viewMode = DRAVOLIOListViewMode.Details Then
                ' Hit-tests the column dividers against the header and column rectangles stored in
                ' _lastHeaderRectPx and _lastHeaderColumnRectsPx, at the current DPI.
                Dim resizeHit As DRAVOLIOListViewColumnResizeHit =
                    _columnResize.HitTest(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, General.PixelSnap.SafeDpi(ctx.Dpi), ptPx)

                If resizeHit.IsValid Then
                    ' A second press on the same divider auto-fits that column instead of starting
                    ' a drag.
                    If _headerResizeDoubleClick.IsDoubleClick(resizeHit.ColumnIndex, ptPx) Then
                        If AutoFitColumn(resizeHit.ColumnIndex, ctx) Then
                            InvalidateVisual()
                        End If

                        ' Clears the pressed row so the matching mouse up is not treated as a row
                        ' click.
                        _pressedIndex = -1
                        UpdateResizeCursor()
                        Return True
                    End If

                    ' BeginDrag can still refuse the drag. In that case the press falls through to
                    ' the header sort test.
                    If _columnResize.BeginDrag(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, General.PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                        MarkListViewLayoutChanged()
                        _pressedIndex = -1
                        UpdateResizeCursor()
                        InvalidateVisual()
                        Return True
                    End If
                End If

                Dim headerColumnIndex As Integer = HitTestHeaderColumnIndex(ptPx, General.PixelSnap.SafeDpi(ctx.Dpi))
                If headerColumnIndex >= 0 AndAlso headerColumnIndex < _columns.Count Then
                    Dim headerColumn As DRAVOLIOListViewColumn = _columns(headerColumnIndex)
                    If headerColumn IsNot Nothing AndAlso headerColumn.Sortable Then
                        ' Sort cycling: a different column starts Ascending, and the current
                        ' column flips between Ascending and Descending. Any other current
                        ' direction returns to Ascending. For example, with column 0 sorted,
                        ' clicking column 2 gives 2 Ascending, clicking it again gives Descending,
                        ' and a third click gives Ascending.
                        Dim nextDirection As DRAVOLIOListViewSortDirection

                        If _sortColumnIndex <> headerColumnIndex Then
                            nextDirection = DRAVOLIOListViewSortDirection.Ascending
                        ElseIf _sortDirection = DRAVOLIOListViewSortDirection.Ascending Then
                            nextDirection = DRAVOLIOListViewSortDirection.Descending
                        Else
                            nextDirection = DRAVOLIOListViewSortDirection.Ascending
                        End If

                        SetSortState(headerColumnIndex, nextDirection)
                        ' The event reports the direction that SetSortState has just applied.
                        RaiseEvent ColumnHeaderClicked(Me, New DRAVOLIOListViewColumnClickEventArgs(headerColumnIndex, nextDirection))
                        UpdateResizeCursor()
                        Return True
                    End If
                End If
            End If

            ' The scrollbar is tested in every view mode, but only for the left button and only
            ' after the header checks.
            If HandleScrollbarMouseDown(ptPx, ctx.Dpi) Then
                UpdateResizeCursor()
                Return True
            End If
        End If

        '  Hit test first so we can decide what to do based on the mouse button.
        Dim clickedIndex As Integer = HitTestItemIndex(ctx, ptPx)

        ' Right clicks never start a drag or change _pressedIndex. They only prepare a request
        ' that OnMouseUp turns into an event.
        If button = CInt(MouseButtons.Right) Then
            ' Stale request state is dropped first, so a right click that lands outside both rows
            ' and the rows viewport leaves nothing for mouse up to raise.
            ResetPendingContextMenuRequest()

            Dim contextMenuDpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            ' The anchor size is 2 × DPI, but never below 2 px: at DPI 1.5 it is 3 px, and at DPI
            ' 0.5 it is 2 px. The rectangle starts at the pointer and extends that far right and
            ' down.
            Dim contextMenuAnchorHalfSize As Single = Math.Max(2.0F, 2.0F * contextMenuDpi)
            Dim contextMenuAnchorRectPx As SkiaSharp.SKRect =
                New SkiaSharp.SKRect(ptPx.X,
                                     ptPx.Y,
                                     ptPx.X + contextMenuAnchorHalfSize,
                                     ptPx.Y + contextMenuAnchorHalfSize)

            If clickedIndex >= 0 AndAlso clickedIndex < _items.Count AndAlso _items(clickedIndex) IsNot Nothing AndAlso _items(clickedIndex).IsSelectable Then
                ' Right-clicking a row that is unselected, or not the primary selection, makes it
                ' the single selection. Right-clicking the primary selected row keeps any
                ' multi-selection intact.
                If Not _selection.IsSelected(clickedIndex) OrElse SelectedIndex <> clickedIndex Then
                    If SelectSingle(clickedIndex) Then
                        EnsureSelectedVisible()
                        RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                        InvalidateVisual()
                    End If
                End If

                ' Only recorded here; ItemContextMenuRequested is raised on the matching
                ' right-button release.
                _pendingContextMenuIndex = clickedIndex
                _pendingContextMenuIsEmptySpace = False
                _pendingContextMenuPointPx = ptPx
                _pendingContextMenuAnchorRectPx = contextMenuAnchorRectPx
                Return True
            End If

            ' A right click in the rows viewport that misses every selectable row becomes an
            ' empty-space request. Clicks outside the viewport return False unhandled.
            If _lastRowsViewportPx.Contains(ptPx.X, ptPx.Y) Then
                _pendingContextMenuIndex = -1
                _pendingContextMenuIsEmptySpace = True
                _pendingContextMenuPointPx = ptPx
                _pendingContextMenuAnchorRectPx = contextMenuAnchorRectPx
                Return True
            End If

            Return False
        End If

        ' Middle and extra buttons are not handled.
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        ' Empty space click clears selection.
        If clickedIndex < 0 Then
            ' Clicking empty space clears the selection. The return value is False when nothing
            ' was selected, so that press is reported as unhandled.
            _pressedIndex = -1
            StopSelectionMotion()
            Dim cleared As Boolean = _selection.Clear()
            ResetItemClickMemory()
            If cleared Then
                MarkSelectionSnapshotDirty()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If

            UpdateResizeCursor()
            Return cleared
        End If

        ' Only remember a pressed row if clicking it can change selection.
        If _items(clickedIndex) Is Nothing OrElse Not _items(clickedIndex).IsSelectable Then
            _pressedIndex = -1
            UpdateResizeCursor()
            Return False
        End If

        _pressedIndex = clickedIndex

        ' Modifiers are read from the global keyboard state at the moment the press is processed.
        Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
        Dim shift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        Dim changed As Boolean
        ' Shift takes precedence, so Ctrl+Shift extends a range rather than toggling.
        If shift Then
            changed = SelectRange(clickedIndex)
        ElseIf ctrl Then
            changed = ToggleSelection(clickedIndex)
        Else
            changed = SelectSingle(clickedIndex)
        End If

        If changed Then
            EnsureSelectedVisible()
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End If

        UpdateResizeCursor()
        ' Repaints even when the selection did not change, because _pressedIndex did.
        InvalidateVisual()
        Return True

    End Function

    ''' <summary>
    ''' Completes what OnMouseDown started: a column drag, a scrollbar interaction, a pending
    ''' context-menu request, or a pressed row.
    ''' </summary>
    Protected Overrides Function OnMouseUp(ctx As Theming.DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
        EnsureRuntime(ctx)

        ' Releasing a column drag consumes the release. If EndDrag reports nothing changed, the
        ' release continues through the normal handling.
        If button = CInt(MouseButtons.Left) AndAlso _columnResize.IsDragging Then
            If _columnResize.EndDrag() Then
                UpdateResizeCursor()
                InvalidateVisual()
                Return True
            End If
        End If

        Dim scrollDirty As Boolean = False
        If button = CInt(MouseButtons.Left) Then
            ' Only the left button ends scrollbar interactions. Its result later decides the
            ' repaint and return value.
            scrollDirty = _scrollInteraction.HandleMouseUp(_scroll)
        End If

        If button = CInt(MouseButtons.Right) Then
            ' The pending request is copied and then reset, so each right press raises at most one
            ' context-menu event.
            Dim contextMenuIndex As Integer = _pendingContextMenuIndex
            Dim isEmptySpaceContextMenu As Boolean = _pendingContextMenuIsEmptySpace
            Dim contextMenuPointPx As SkiaSharp.SKPoint = _pendingContextMenuPointPx
            Dim contextMenuAnchorRectPx As SkiaSharp.SKRect = _pendingContextMenuAnchorRectPx

            ResetPendingContextMenuRequest()

            ' The index is rechecked because the items may have changed between press and release.
            If contextMenuIndex >= 0 AndAlso contextMenuIndex < _items.Count AndAlso _items(contextMenuIndex) IsNot Nothing AndAlso _items(contextMenuIndex).IsSelectable Then
                RaiseEvent ItemContextMenuRequested(Me, New DRAVOLIOListViewItemContextMenuRequestedEventArgs(contextMenuIndex, _items(contextMenuIndex), contextMenuPointPx, contextMenuAnchorRectPx))
                InvalidateVisual()
                Return True
            End If

            If isEmptySpaceContextMenu Then
                RaiseEvent EmptySpaceContextMenuRequested(Me, New DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs(contextMenuPointPx, contextMenuAnchorRectPx))
                InvalidateVisual()
                Return True
            End If

            If scrollDirty Then
                InvalidateVisual()
            End If
            Return scrollDirty
        End If

        If button <> CInt(MouseButtons.Left) Then
            If scrollDirty Then
                InvalidateVisual()
            End If
            Return scrollDirty
        End If

        ' The pressed row is taken and cleared in one step, so a release is matched to at most one
        ' press.
        Dim pressed As Integer = _pressedIndex
        _pressedIndex = -1

        If pressed >= 0 Then
            Dim clickedIndex As Integer = HitTestItemIndex(ctx, ptPx)
            ' Activation needs the release to land on the pressed row, and _itemDoubleClick must
            ' report a double click at that index and point. Releasing over any other row resets
            ' the click memory instead.
            If clickedIndex = pressed AndAlso clickedIndex < _items.Count AndAlso _items(clickedIndex) IsNot Nothing AndAlso _items(clickedIndex).IsSelectable Then
                If _itemDoubleClick.IsDoubleClick(clickedIndex, ptPx) Then
                    RaiseEvent ItemActivated(Me, EventArgs.Empty)
                End If
            Else
                ResetItemClickMemory()
            End If

            ' A pressed row was cleared, so the call repaints and reports the release as handled.
            scrollDirty = True
        End If

        UpdateResizeCursor()

        If scrollDirty Then
            InvalidateVisual()
        End If
        Return scrollDirty
    End Function

    ''' <summary>
    ''' Clears transient hover, pressed and pending-menu state when the pointer leaves. State owned
    ''' by an ongoing column drag or scrollbar drag is kept, so those drags survive the pointer
    ''' leaving.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ctx As Theming.DRAVOLIOThemeContext)
        Dim changed As Boolean = False

        If Not _columnResize.IsDragging AndAlso _columnResize.HoverColumnIndex <> -1 Then
            _columnResize.ClearHoverOnly()
            changed = True
        End If

        If _hoverIndex <> -1 Then
            _hoverIndex = -1
            changed = True
        End If

        ' A pending right click is discarded, so releasing the button outside raises no
        ' context-menu event.
        If _pendingContextMenuIndex <> -1 OrElse _pendingContextMenuIsEmptySpace Then
            ResetPendingContextMenuRequest()
            changed = True
        End If

        If Not _scrollInteraction.IsDragging AndAlso _pressedIndex <> -1 Then
            _pressedIndex = -1
            changed = True
        End If

        If Not _scrollInteraction.IsDragging Then
            If _scrollInteraction.HandleMouseLeave(_scroll) Then
                changed = True
            End If
        End If

        ' The resize cursor stays while a column drag continues; otherwise it is reset.
        If _columnResize.IsDragging Then
            UpdateResizeCursor()
        Else
            ResetResizeCursor()
        End If

        If changed Then
            InvalidateVisual()
        End If

    End Sub

    ''' <summary>
    ''' Claims the wheel whenever a scroll model exists, without checking whether scrolling is
    ''' possible.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As Theming.DRAVOLIOThemeContext, ptPx As SkiaSharp.SKPoint) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        ' ListView can scroll its content.
        Return _scroll IsNot Nothing
    End Function

    ''' <summary>
    ''' Reports whether a wheel delta would actually scroll, using the same per-step size as
    ''' OnMouseWheel, without moving anything.
    ''' </summary>
    Friend Overrides Function CanHandlePointerWheel(ctx As Theming.DRAVOLIOThemeContext, delta As Integer, ptPx As SkiaSharp.SKPoint) As Boolean
        If Not WantsPointerWheel(ctx, ptPx) Then
            Return False
        End If

        EnsureRuntime(ctx)
        If _scroll Is Nothing Then
            Return False
        End If

        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim stepPx As Single = ResolveScrollStepPx(dpi)

        Return _scroll.CanMouseWheel(delta, stepPx)
    End Function

    ''' <summary>
    ''' An active rename must commit before the list scrolls. If the commit fails (empty name or
    ''' cancelled by a handler), the wheel is ignored and the editor stays where it is.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ctx As Theming.DRAVOLIOThemeContext, delta As Integer, ptPx As SkiaSharp.SKPoint)
        EnsureRuntime(ctx)
        If IsInlineRenameActive AndAlso Not CommitInlineRename() Then
            Return
        End If
        If _scroll Is Nothing Then
            Return
        End If

        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim stepPx As Single = ResolveScrollStepPx(dpi)

        If _scroll.MouseWheel(delta, stepPx) Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' When the scrollbar takes the move, row hover is cleared and True is returned. If only the
    ''' scrollbar hover state flipped, the call repaints but returns False so the caller can still
    ''' update row hover.
    ''' </summary>
    Private Function HandleScrollbarMove(ptPx As SkiaSharp.SKPoint) As Boolean
        Dim wasHover As Boolean = _scrollInteraction.IsHover
        If _scrollInteraction.HandleMove(_scroll, _lastRailRectPx, ptPx) Then
            _hoverIndex = -1
            InvalidateVisual()
            Return True
        End If

        If wasHover <> _scrollInteraction.IsHover Then
            InvalidateVisual()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Row hover is cleared when the scrollbar takes the press, so no row stays highlighted under
    ''' the scrollbar interaction.
    ''' </summary>
    Private Function HandleScrollbarMouseDown(ptPx As SkiaSharp.SKPoint, dpi As Single) As Boolean
        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        Dim stepPx As Single = ResolveScrollStepPx(safeDpi)
        Dim handled As Boolean = _scrollInteraction.HandleMouseDown(_scroll, _lastRailRectPx, ptPx, stepPx, 0.9F)
        If handled Then
            _hoverIndex = -1
            InvalidateVisual()
        End If

        Return handled
    End Function

    ''' <summary>
    ''' One scroll step equals one visual row for the current view mode. In LargeIcon mode it is the
    ''' tile height, in Tiles mode the tile row height, and otherwise _rowHeightDip × DPI with a
    ''' minimum of 1 px. For example, 24 DIP at DPI 1.25 gives 30 px. Zero, negative, NaN or
    ''' infinite DPI is treated as 1.
    ''' </summary>
    Private Function ResolveScrollStepPx(dpi As Single) As Single
        Dim safeDpi As Single = dpi
        If safeDpi <= 0.0F OrElse Single.IsNaN(safeDpi) OrElse Single.IsInfinity(safeDpi) Then safeDpi = 1.0F

        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                Return ResolveLargeIconTileSize(safeDpi).Height
            Case DRAVOLIOListViewMode.Tiles
                Return ResolveTileRowHeight(safeDpi)
            Case Else
                Return Math.Max(1.0F, _rowHeightDip * safeDpi)
        End Select
    End Function

    ''' <summary>
    ''' Typed text is consumed only while renaming. Otherwise it is left to other handlers.
    ''' </summary>
    Protected Overrides Function OnTextInput(ctx As Theming.DRAVOLIOThemeContext, text As String) As Boolean
        If IsInlineRenameActive Then
            Return HandleInlineRenameTextInput(text)
        End If

        Return False
    End Function

    Protected Overrides Function OnKeyDown(ctx As Theming.DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        ' Escape first ends a column drag, before the rename editor or the selection sees the key.
        If keyCode = Keys.Escape AndAlso _columnResize.IsDragging Then
            If _columnResize.EndDrag() Then
                UpdateResizeCursor()
                InvalidateVisual()
                Return True
            End If
        End If

        ' While renaming, every key goes to the editor and list navigation is skipped.
        If IsInlineRenameActive Then
            Return HandleInlineRenameKeyDown(ctx, keyCode)
        End If

        If _items.Count <= 0 Then
            Return False
        End If

        ' F2 renames the primary selected item, initially selecting the name without its
        ' extension. If the rename is refused, F2 ends up returning False.
        If keyCode = Keys.F2 Then
            Dim currentIndex As Integer = SelectedIndex
            If currentIndex >= 0 AndAlso BeginInlineRename(currentIndex, True) Then
                Return True
            End If
        End If

        Dim current As Integer = SelectedIndex

        ' Up and Down work in every mode. Left and Right move only in LargeIcon mode. Each move
        ' assigns SelectedIndex, and all targets skip null and non-selectable items.
        Select Case keyCode
            Case Keys.Up
                current = FindKeyboardTargetIndex(current, -1, True)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If

            Case Keys.Down
                current = FindKeyboardTargetIndex(current, 1, True)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If

            Case Keys.Left
                If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                    current = FindKeyboardTargetIndex(current, -1, False)
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If
                End If

            Case Keys.Right
                If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                    current = FindKeyboardTargetIndex(current, 1, False)
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If
                End If

            Case Keys.Home
                current = FindNextSelectable(0)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If

            Case Keys.End
                current = FindPreviousSelectable(_items.Count - 1)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If

            ' Space is swallowed without changing anything.
            Case Keys.Space
                Return True

            Case Keys.Enter
                If SelectedIndex >= 0 AndAlso SelectedIndex < _items.Count AndAlso _items(SelectedIndex) IsNot Nothing AndAlso _items(SelectedIndex).IsSelectable Then
                    RaiseEvent ItemActivated(Me, EventArgs.Empty)
                    Return True
                End If

            Case Keys.A
                ' Ctrl+A selects every item that IsItemEnabled accepts. It returns True only if
                ' the selection actually changed.
                If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                    StopSelectionMotion()
                    Dim changed As Boolean = _selection.SelectAllEnabled(_items.Count, AddressOf IsItemEnabled)
                    If changed Then
                        MarkSelectionSnapshotDirty()
                        RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                        InvalidateVisual()
                    End If
                    Return changed
                End If

            Case Keys.Escape
                StopSelectionMotion()
                Dim changed As Boolean = _selection.Clear()
                If changed Then
                    MarkSelectionSnapshotDirty()
                    RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If

                Return changed

        End Select

        ' Reached for unhandled keys and for navigation keys that found no target.
        Return False
    End Function

    ''' <summary>
    ''' Steps from the current index in the given direction until it finds a selectable item, with
    ''' no wrap-around. With no valid current index it starts just outside the list, at −1 or Count,
    ''' so the first step enters from the matching end. In LargeIcon mode, vertical moves step by a
    ''' whole icon row. For example, with 4 columns, Down from 5 tries 9, then 13; Up from 2 tries
    ''' −2 and returns −1.
    ''' </summary>
    Private Function FindKeyboardTargetIndex(currentIndex As Integer, direction As Integer, vertical As Boolean) As Integer
        If _items.Count <= 0 Then Return -1
        If direction = 0 Then Return -1

        Dim start As Integer = currentIndex
        If start < 0 OrElse start >= _items.Count Then
            start = If(direction > 0, -1, _items.Count)
        End If

        Dim stepAmount As Integer = direction

        If _viewMode = DRAVOLIOListViewMode.LargeIcon AndAlso vertical Then
            Dim dpi As Single = 1.0F
            ' The DPI comes from the host context when one is available. Any failure reading it
            ' falls back to 1.0, so the column count is still computed.
            Try
                If Host IsNot Nothing AndAlso Host.Context IsNot Nothing Then
                    dpi = General.PixelSnap.SafeDpi(Host.Context.Dpi)
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(FindKeyboardTargetIndex), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\List\ListView\Input\DRAVOLIOListView.Input.vb", 634)
                dpi = 1.0F
            End Try

            Dim tileSize As SkiaSharp.SKSize = ResolveLargeIconTileSize(dpi)
            Dim columns As Integer = ResolveLargeIconColumnCount(tileSize.Width)
            ' A column count of zero leaves the step at one item.
            If columns > 0 Then
                stepAmount = direction * columns
            End If
        End If

        Dim candidate As Integer = start + stepAmount
        While candidate >= 0 AndAlso candidate < _items.Count
            If _items(candidate) IsNot Nothing AndAlso _items(candidate).IsSelectable Then Return candidate
            candidate += stepAmount
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Scans forward from startIndex, with negative starts clamped to 0. Returns −1 when no item at
    ''' or after it is selectable.
    ''' </summary>
    Private Function FindNextSelectable(startIndex As Integer) As Integer
        If _items.Count <= 0 Then Return -1

        For i As Integer = Math.Max(0, startIndex) To _items.Count - 1
            If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Scans backward from startIndex, with starts past the end clamped to the last index. Returns
    ''' −1 when nothing at or before it is selectable.
    ''' </summary>
    Private Function FindPreviousSelectable(startIndex As Integer) As Integer
        If _items.Count <= 0 Then Return -1

        For i As Integer = Math.Min(_items.Count - 1, startIndex) To 0 Step -1
            If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Shows the horizontal resize cursor while a column drag is active or a divider is hovered,
    ''' and the normal cursor otherwise.
    ''' </summary>
    Private Sub UpdateResizeCursor()
        If _columnResize Is Nothing Then
            ResetResizeCursor()
            Return
        End If

        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_columnResize.IsDragging OrElse Not (_columnResize.HoverColumnIndex < 0))
    End Sub

    Private Sub ResetResizeCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
    End Sub

#End Region

End Class
End Namespace
