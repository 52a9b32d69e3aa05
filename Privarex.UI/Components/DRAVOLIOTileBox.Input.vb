' Routes pointer, wheel, leave, cancel and focus-loss input between the scroll adapter and the
' tile grid. A point at or right of the cached content rect's right edge belongs to the scrollbar
' rail. Inside content the adapter still gets the first look, and a tile index is resolved with
' HitTestIndex only when the adapter does not claim the point. Hover and press indices are fields
' that rendering reads, so the handlers repaint after changing them. A click is a press and a
' release on the same tile; it toggles selection and then raises ItemClicked, and exceptions in
' these handlers go to the fault boundary instead of propagating.
Imports System
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTileBox

#Region "Input Wiring"
    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Try
            ' Runs before any rail test so a theme change has already rebuilt the adapter; if no
            ' adapter exists yet, the move is dropped.
            EnsureScroll(ctx)
            If _scroll Is Nothing Then Return
            ' _lastContent comes from the last render and stops where the rail begins; it is empty
            ' before the first render, so this branch cannot fire then. Tile hover is cleared so
            ' no tile stays highlighted while the pointer is on the rail.
            If Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right Then
                _scroll.MouseMove(ptPx)
                _isOverScrollbar = True
                If _hoverIndex <> -1 Then
                    _hoverIndex = -1
                    SafeInvalidate()
                End If
                Return
            End If
            ' Inside content the adapter is still asked first; when it returns True the point is
            ' treated as rail, hover is cleared and no tile is hit tested.
            Dim overRail As Boolean = _scroll.MouseMove(ptPx)
            _isOverScrollbar = overRail
            If overRail Then
                If _hoverIndex <> -1 Then
                    _hoverIndex = -1
                    SafeInvalidate()
                End If
                Return
            End If
            Dim newHover = HitTestIndex(ptPx)
            ' Repaint only on an actual change: moving within tile 3 keeps hover at 3 and causes
            ' no invalidate, and -1 stands for no tile.
            If newHover <> _hoverIndex Then
                _hoverIndex = newHover
                SafeInvalidate()
            End If
        Catch ex As Exception
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(
                ex,
                DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerMoveFallback,
                NameOf(DRAVOLIOTileBox),
                "DRAVOLIOTileBox.OnMouseMove",
                Nothing)
        End Try
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox.OnMouseDown")
        Try
            If ctx Is Nothing Then Return False
            If Not Enabled Then Return False
            ' A press whose button value differs from 1048576 is ignored and reported as not
            ' consumed, and press state stays unchanged.
            If button <> 1048576 Then Return False
            EnsureScroll(ctx)
            If _scroll Is Nothing Then Return False
            Dim onRail As Boolean = (Not _lastContent.IsEmpty AndAlso ptPx.X >= _lastContent.Right)
            ' ComputeRowStepPx gives the adapter the current row step, floored at 24 pixels per
            ' DPI unit.
            Dim rowStepPx As Single = ComputeRowStepPx(ctx)
            If onRail Then
                ' Both outcomes drop any pending tile press and mark the pointer as over the rail;
                ' only the adapter's result decides whether the press counts as consumed.
                If _scroll.MouseDown(ptPx, rowStepPx, 0.9F) Then
                    _pressedIndex = -1
                    _isOverScrollbar = True
                    SafeInvalidate()
                    Return True
                Else
                    _pressedIndex = -1
                    _isOverScrollbar = True
                    SafeInvalidate()
                    Return False
                End If
            Else
                _isOverScrollbar = False
                ' A press in content records the hit tile, or -1 for gaps and empty space, for
                ' OnMouseUp to compare against; the press is consumed only when it lands on a real
                ' item index.
                Dim idx = HitTestIndex(ptPx)
                _pressedIndex = idx
                SafeInvalidate()
                Return (idx >= 0 AndAlso idx < _items.Count)
            End If
        Catch ex As Exception
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(
                ex,
                DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerDownFallback,
                NameOf(DRAVOLIOTileBox),
                "DRAVOLIOTileBox.OnMouseDown",
                Nothing)
            ' State is reset after an exception so a later release cannot complete a half-recorded
            ' click.
            _pressedIndex = -1
            _isOverScrollbar = False
            Return False
        End Try
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox.OnMouseUp")
        Try
            If ctx Is Nothing Then Return False
            If button <> 1048576 Then Return False
            If _scroll Is Nothing Then Return False
            ' A release that ends a scrollbar interaction is consumed here and never reaches the
            ' tile click logic.
            If _scroll.MouseUp() Then Return True
            ' The press is read and cleared before anything else, so one press can complete at
            ' most one click.
            Dim press = _pressedIndex
            _pressedIndex = -1
            If press >= 0 Then
                Dim idx = HitTestIndex(ptPx)
                ' A click needs the press and the release on the same tile: pressing tile 4 and
                ' releasing on tile 5 only repaints, changes no selection and returns False.
                If idx = press AndAlso idx < _items.Count Then
                    Dim it = _items(idx)
                    ' A Nothing slot in the list clears the selection and consumes the click
                    ' without raising ItemClicked.
                    If it Is Nothing Then
                        SetSelectionInternal(Guid.Empty, Nothing)
                        Return True
                    End If
                    ' This uses the same identity rule as IsTileSelected: items with a non-empty
                    ' IconId match by id, and all others match by reference.
                    Dim isSelected As Boolean = False
                    If it.IconId <> Guid.Empty Then
                        isSelected = (_selectedId <> Guid.Empty AndAlso it.IconId = _selectedId)
                    Else
                        isSelected = (_selectedRef IsNot Nothing AndAlso ReferenceEquals(it, _selectedRef))
                    End If
                    ' Clicking the selected tile again clears the selection; otherwise the tile
                    ' becomes selected by id or by reference. SetSelectionInternal raises
                    ' SelectionChanged, when the selection really changes, before ItemClicked is
                    ' raised below.
                    If isSelected Then
                        SetSelectionInternal(Guid.Empty, Nothing)
                    Else
                        If it.IconId <> Guid.Empty Then
                            SetSelectionInternal(it.IconId, Nothing)
                        Else
                            SetSelectionInternal(Guid.Empty, it)
                        End If
                    End If
                    RaiseEvent ItemClicked(Me, New DRAVOLIOTileClickedEventArgs(press))
                    Return True
                Else
                    SafeInvalidate()
                End If
            End If
            Return False
        Catch ex As Exception
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(
                ex,
                DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerUpFallback,
                NameOf(DRAVOLIOTileBox),
                "DRAVOLIOTileBox.OnMouseUp",
                Nothing)
            _pressedIndex = -1
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Claims wheel input anywhere over the control while it is enabled and a scroll adapter
    ''' exists.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
        If ctx Is Nothing OrElse Not Enabled Then Return False
        EnsureScroll(ctx)
        Return _scroll IsNot Nothing
    End Function

    Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
        ' Defers to the adapter's CanMouseWheel with the same row step that OnMouseWheel will use,
        ' so the answer matches the later scroll.
        If Not WantsPointerWheel(ctx, ptPx) Then Return False
        EnsureScroll(ctx)
        If _scroll Is Nothing Then Return False
        Dim rowStepPx As Single = ComputeRowStepPx(ctx)
        Return _scroll.CanMouseWheel(delta, rowStepPx)
    End Function

    Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TileBox, "DRAVOLIOTileBox.OnMouseWheel")
        Try
            EnsureScroll(ctx)
            If _scroll Is Nothing Then Return
            Dim rowStepPx As Single = ComputeRowStepPx(ctx)
            ' Repaint only when the adapter reports that the wheel moved it.
            If _scroll.MouseWheel(delta, rowStepPx) Then
                SafeInvalidate()
            End If
        Catch ex As Exception
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(
                ex,
                DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxWheelFallback,
                NameOf(DRAVOLIOTileBox),
                "DRAVOLIOTileBox.OnMouseWheel",
                Nothing)
        End Try
    End Sub

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        Try
            Dim changed As Boolean = False
            ' Hover and press are both cleared. A repaint follows whenever either was set or an
            ' adapter exists, since the adapter is also told that the pointer left.
            If _hoverIndex <> -1 OrElse _pressedIndex <> -1 Then
                _hoverIndex = -1
                _pressedIndex = -1
                changed = True
            End If
            If _scroll IsNot Nothing Then
                _scroll.MouseLeave()
                changed = True
            End If
            If changed Then
                MarkFrameCacheDirty()
                InvalidateVisual()
            End If
        Catch ex As Exception
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(
                ex,
                DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerLeaveFallback,
                NameOf(DRAVOLIOTileBox),
                "DRAVOLIOTileBox.OnMouseLeave",
                Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike leave, cancel resets unconditionally: it also clears the rail flag and aborts any
    ''' scroll interaction in progress.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        Try
            _pressedIndex = -1
            _hoverIndex = -1
            _isOverScrollbar = False
            _scroll?.CancelInteraction()
            MarkFrameCacheDirty()
            InvalidateVisual()
        Catch ex As Exception
            DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRenderFallback(
                ex,
                DRAVOLIOVirtualizationConsumerDiagnosticCode.TileBoxPointerCancelFallback,
                NameOf(DRAVOLIOTileBox),
                "DRAVOLIOTileBox.OnMouseCancel",
                Nothing)
        End Try
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        ' Losing host focus is handled as a cancel, so a press held across the focus change cannot
        ' complete a click later.
        OnMouseCancel(ctx)
    End Sub

#End Region

End Class
End Namespace
