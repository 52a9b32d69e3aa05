' Routes pointer, wheel and keyboard input for the tree. Each pointer event first makes sure the
' renderer and scroll adapter exist, lets the scrollbar rail claim the event, then hit-tests the
' rows cached by the last render. A left press selects the row and may toggle expansion on the
' expander glyph; a release on the same row feeds the double-click tracker that raises
' NodeActivated. Expansion changes bump the projection revision so the next flatten and render
' reflect them.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Input
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOTreeView

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Scrollbar hover or drag takes priority. Row hover is updated only when the rail did not
        ''' consume the move, and a repaint happens only when the hovered node actually changed.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TreeView, NameOf(DRAVOLIOTreeView) & "." & NameOf(OnMouseMove))
            EnsureRuntime(ctx)

            If HandleScrollbarMove(ptPx) Then Return

            Dim hit = HitTestRow(ptPx)
            Dim hovered = If(hit.HasValue, hit.Value.Node, Nothing)

            If _interaction.SetHover(hovered) Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the event is consumed. A press outside any row clears the pressed
        ''' state and returns False so the host can handle it.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.TreeView, NameOf(DRAVOLIOTreeView) & "." & NameOf(OnMouseDown))
            EnsureRuntime(ctx)

            If button = MouseButtons.Left AndAlso HandleScrollbarMouseDown(ptPx, ctx.Dpi) Then Return True

            Dim hit = HitTestRow(ptPx)
            If Not hit.HasValue Then
                If _interaction.ClearPressed() Then InvalidateVisual()
                Return False
            End If

            Dim node = hit.Value.Node
            If node Is Nothing Then
                If _interaction.ClearPressed() Then InvalidateVisual()
                Return False
            End If

            ' A right click selects the row only if it is not already selected, which keeps the
            ' current selection. It never sets the pressed state.
            If button = MouseButtons.Right Then
                If Not _selection.IsSelected(node) Then
                    SelectedNode = node
                End If
                Return True
            End If

            If button <> MouseButtons.Left Then
                Return False
            End If

            ' The row is marked pressed and selected before the expander check, so clicking the
            ' glyph also selects the node.
            _interaction.SetPressed(node)
            SelectedNode = node

            If hit.Value.HasExpander AndAlso hit.Value.ExpanderRect.Contains(ptPx.X, ptPx.Y) Then
                ' SetExpandedFromOwner reports whether the state changed. Only then is the
                ' projection invalidated, state normalized without a selection event, click memory
                ' reset (row positions shift), and the event raised.
                If node.SetExpandedFromOwner(Not node.IsExpanded) Then
                    IncrementTreeProjectionRevision()
                    NormalizeTreeStateAfterNodesChanged(False)
                    ResetClickMemory()
                    RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
                End If
                ' Clearing the pressed state keeps the release from counting toward a double
                ' click. Selection is applied again after normalization in case normalization
                ' altered it.
                _interaction.ClearPressed()
                SelectedNode = node
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' A left release first ends any scrollbar interaction, then resolves the pressed row.
        ''' Releasing over the same row counts toward a double click, and releasing elsewhere resets
        ''' click memory. Non-left releases only report scrollbar handling.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            EnsureRuntime(ctx)
            Dim handled As Boolean = False

            If button = MouseButtons.Left Then
                handled = If(_scrollInteraction.HandleMouseUp(_scroll), True, handled)
            End If

            If button <> MouseButtons.Left Then
                If handled Then InvalidateVisual()
                Return handled
            End If

            Dim pressed = _interaction.PressedNode
            If pressed IsNot Nothing Then
                Dim hit = HitTestRow(ptPx)
                _interaction.ClearPressed()

                If hit.HasValue AndAlso ReferenceEquals(hit.Value.Node, pressed) Then
                    If _doubleClick.IsDoubleClick(pressed, ptPx) Then
                        RaiseEvent NodeActivated(Me, EventArgs.Empty)
                    End If
                Else
                    ResetClickMemory()
                End If

                handled = True
            End If

            If handled Then InvalidateVisual()
            Return handled
        End Function

        ''' <summary>
        ''' Hover always clears on leave. During a scrollbar drag, the pressed state and scroll
        ''' interaction are kept so dragging can continue outside the control.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            Dim changed As Boolean = False
            If _interaction.ClearHover() Then changed = True
            If Not _scrollInteraction.IsDragging Then
                If _interaction.ClearPressed() Then changed = True
                If _scrollInteraction.HandleMouseLeave(_scroll) Then changed = True
            End If
            If changed Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears all interaction state and cancels scroll interaction; losing host focus is
        ''' treated the same way.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            Dim changed As Boolean = False
            If _interaction.ClearAll() Then changed = True
            If _scrollInteraction.Cancel(_scroll) Then changed = True
            If changed Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            OnMouseCancel(ctx)
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Return _scroll IsNot Nothing
        End Function

        ''' <summary>
        ''' A wheel step is three rows, and the scroll adapter decides whether the delta can still
        ''' move, so a tree at its limit reports it cannot handle the wheel.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            EnsureRuntime(ctx)
            If _scroll Is Nothing Then Return False
            Dim rowH = ResolveRowHeightPx(ctx.Dpi) * 3.0F
            Return _scroll.CanMouseWheel(delta, rowH)
        End Function

        ''' <summary>
        ''' Takes focus on wheel so keyboard navigation follows. With 28 px rows the step passed to
        ''' the adapter is 84 px.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            RequestFocus()
            EnsureRuntime(ctx)
            If _scroll Is Nothing Then Return
            Dim rowH = ResolveRowHeightPx(ctx.Dpi) * 3.0F
            If _scroll.MouseWheel(delta, rowH) Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' When the rail consumes the move, row hover is cleared so no row looks hovered under the
        ''' scrollbar. A change in rail hover alone still triggers a repaint.
        ''' </summary>
        Private Function HandleScrollbarMove(ptPx As SKPoint) As Boolean
            Dim previousHover = _scrollInteraction.IsHover
            If _scrollInteraction.HandleMove(_scroll, _lastRailRectPx, ptPx) Then
                _interaction.ClearHover()
                InvalidateVisual()
                Return True
            End If

            If previousHover <> _scrollInteraction.IsHover Then
                InvalidateVisual()
            End If
            Return False
        End Function

        ''' <summary>
        ''' Passes the row height and a 0.9 factor to the scroll controller; a consumed press clears
        ''' row hover.
        ''' </summary>
        Private Function HandleScrollbarMouseDown(ptPx As SKPoint, dpi As Single) As Boolean
            Dim rowHeightPx = ResolveRowHeightPx(dpi)
            Dim handled = _scrollInteraction.HandleMouseDown(_scroll, _lastRailRectPx, ptPx, rowHeightPx, 0.9F)
            If handled Then
                _interaction.ClearHover()
                InvalidateVisual()
            End If
            Return handled
        End Function

        ''' <summary>
        ''' Keyboard navigation works on the flattened projection around the current selection.
        ''' Selection changes go through SelectedNode so motion, scroll-into-view and the event all
        ''' apply, and expansion changes rebuild the projection immediately. Unhandled keys return
        ''' False.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Dim result = DRAVOLIOTreeKeyboardNavigator.HandleKeyFromFlattened(EnsureFlattenedProjection(), _selection.SelectedNode, keyCode)

            Select Case result.Action
                Case DRAVOLIOTreeKeyboardAction.SelectionChanged
                    SelectedNode = result.SelectedNode
                    Return True

                Case DRAVOLIOTreeKeyboardAction.ExpansionChanged
                    IncrementTreeProjectionRevision()
                    EnsureFlattenedProjection()
                    ResetClickMemory()
                    RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                    Return True

                Case DRAVOLIOTreeKeyboardAction.Activated
                    RaiseEvent NodeActivated(Me, EventArgs.Empty)
                    Return True

                Case Else
                    Return False
            End Select
        End Function

    End Class

End Namespace
