' Turns pointer, keyboard and text input into selection, filter and transfer changes for the two
' panels, and holds the mutation core those inputs share. Pointer handlers record hover and press
' state from hit tests that rebuild row geometry from the rectangles and layout plan stored by the
' last render, so hit testing matches what was last painted. Selection and transfers go through
' SetAvailableSelection, SetSelectedSelection, MoveOne and MoveAll, which clamp indexes, keep at
' most one panel selected, start motion, repaint and raise events. Typed text and filter keys act
' on whichever panel was last pressed.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOTransferList
        Inherits DRAVOLIOControlBase

#Region "Pointer And Keyboard"
        ''' <summary>
        ''' Handles mouse move state for the component.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
            ' The previous hover values are kept so the control repaints only when the hovered
            ' action or row changes, not on every pixel of movement.
            Dim previousAction As TransferAction = _hoverAction
            Dim previousRow As RowHit = _hoverRow
            _hoverAction = HitTestAction(ptPx)
            _hoverRow = HitTestRow(ptPx)
            ' Rows are compared by both panel flag and index, because the same index can exist in
            ' both panels.
            If previousAction <> _hoverAction OrElse previousRow.LeftList <> _hoverRow.LeftList OrElse previousRow.Index <> _hoverRow.Index Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Handles mouse down state for the component.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            ' Only the left button interacts; other buttons return False so the host can route
            ' them elsewhere.
            If button <> CInt(MouseButtons.Left) Then Return False
            ' A press anywhere inside a panel, even on empty space, chooses which panel's filter
            ' receives typed text, Backspace, Delete and Escape.
            If _availablePanelRect.Contains(ptPx.X, ptPx.Y) Then _activeAvailablePanel = True
            If _selectedPanelRect.Contains(ptPx.X, ptPx.Y) Then _activeAvailablePanel = False
            ' HitTestAction returns an action only when it can run, so a press on a disabled
            ' button records None and shows no pressed state.
            _pressedAction = HitTestAction(ptPx)
            _pressedRow = HitTestRow(ptPx)
            If _pressedAction <> TransferAction.None OrElse _pressedRow.Index >= 0 Then
                InvalidateVisual()
                Return True
            End If

            ' Clicks on panel background still return True and are consumed; clicks outside both
            ' panels and every enabled button are left to the host.
            Return _availablePanelRect.Contains(ptPx.X, ptPx.Y) OrElse _selectedPanelRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Handles mouse up state for the component.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The press state is copied and cleared before acting, so the button or row drawn as
            ' pressed is released whichever branch returns below.
            Dim pressedAction As TransferAction = _pressedAction
            Dim pressedRow As RowHit = _pressedRow
            _pressedAction = TransferAction.None
            _pressedRow = New RowHit(False, -1)
            ' An action runs only when the release lands on the same enabled action as the press,
            ' so dragging off a button before releasing cancels it.
            If pressedAction <> TransferAction.None AndAlso pressedAction = HitTestAction(ptPx) Then
                ExecuteAction(pressedAction)
                InvalidateVisual()
                Return True
            End If

            Dim releaseRow As RowHit = HitTestRow(ptPx)
            ' A row is selected only when released over the same panel and row that was pressed;
            ' the selection helper raises SelectionChanged when the index changes.
            If pressedRow.Index >= 0 AndAlso pressedRow.LeftList = releaseRow.LeftList AndAlso pressedRow.Index = releaseRow.Index Then
                If pressedRow.LeftList Then
                    SetAvailableSelection(pressedRow.Index, True)
                Else
                    SetSelectedSelection(pressedRow.Index, True)
                End If

                InvalidateVisual()
                Return True
            End If

            ' The press started on something but ended elsewhere: nothing changes, but the input
            ' is consumed and the pressed look is repainted away.
            If pressedAction <> TransferAction.None OrElse pressedRow.Index >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Handles mouse leave state for the component.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Handles mouse cancel state for the component.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Handles host focus loss.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
            ' Unlike ResetPointerState, focus loss clears only the press state; hover is left for
            ' the next mouse move to update.
            _pressedAction = TransferAction.None
            _pressedRow = New RowHit(False, -1)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Handles key down input for the component.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean
            ' A disabled list consumes no keys.
            If Not Enabled Then Return False

            ' Backspace never falls through: it trims the active filter and returns False when
            ' that filter is already empty, so the key is not consumed.
            If keyCode = Keys.Back Then Return TrimActiveFilterBack()
            ' Delete and Escape clear a non-empty filter; with an empty filter they reach the
            ' Select, which has no case for them, and return False.
            If keyCode = Keys.Delete OrElse keyCode = Keys.Escape Then
                If ClearActiveFilter() Then Return True
            End If

            Select Case keyCode
                Case Keys.Up
                    ' Because selecting in one panel clears the other, at most one index is
                    ' non-negative; navigation targets the selected panel only when it alone holds
                    ' a selection, otherwise the available panel. Indexes are positions in the
                    ' full list, so items hidden by a filter are stepped through too. Example:
                    ' with both indexes -1, Up gives Math.Max(0, -2) = 0 and selects the first
                    ' available item.
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        SetSelectedSelection(Math.Max(0, _selectedSelectedIndex - 1), True)
                    Else
                        SetAvailableSelection(Math.Max(0, _availableSelectedIndex - 1), True)
                    End If

                    Return True
                Case Keys.Down
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        ' Down from no selection gives Math.Max(0, 0) = 0, the first item; on the
                        ' last item Math.Min(Count - 1, ...) holds the selection in place.
                        SetSelectedSelection(Math.Min(_selected.Count - 1, Math.Max(0, _selectedSelectedIndex + 1)), True)
                    Else
                        SetAvailableSelection(Math.Min(_available.Count - 1, Math.Max(0, _availableSelectedIndex + 1)), True)
                    End If

                    Return True
                Case Keys.Right
                    ' In right-to-left layout ResolveRects puts the available panel on the right,
                    ' so the two keys swap and each arrow moves an item in the direction it points
                    ' on screen.
                    If DRAVOLIOTransferListPolicy.ResolveRightToLeft() Then
                        MoveTargetToAvailable()
                    Else
                        MoveSelectedToTarget()
                    End If

                    Return True
                Case Keys.Left
                    If DRAVOLIOTransferListPolicy.ResolveRightToLeft() Then
                        MoveSelectedToTarget()
                    Else
                        MoveTargetToAvailable()
                    End If

                    Return True
                Case Keys.Enter, Keys.Space
                    ' Enter and Space move the selected item out of whichever panel holds the
                    ' selection; with no selection nothing moves but the key is still consumed.
                    If _availableSelectedIndex >= 0 Then
                        MoveSelectedToTarget()
                    ElseIf _selectedSelectedIndex >= 0 Then
                        MoveTargetToAvailable()
                    End If

                    Return True
                Case Keys.Home
                    ' Home and End pick the panel by the same rule as Up and Down; End targets
                    ' Count - 1 of that panel.
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        SetSelectedSelection(0, True)
                    Else
                        SetAvailableSelection(0, True)
                    End If

                    Return True
                Case Keys.End
                    If _selectedSelectedIndex >= 0 AndAlso _availableSelectedIndex < 0 Then
                        SetSelectedSelection(_selected.Count - 1, True)
                    Else
                        SetAvailableSelection(_available.Count - 1, True)
                    End If

                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Handles text input for the component.
        ''' </summary>
        Protected Overrides Function OnTextInput(ByVal ctx As DRAVOLIOThemeContext, ByVal text As String) As Boolean
            ' Null or empty input is not consumed.
            If String.IsNullOrEmpty(text) Then Return False
            Dim changed As Boolean = False
            For Each ch As Char In text
                ' Control characters are skipped so only printable text reaches the filter.
                If Char.IsControl(ch) Then Continue For
                If _activeAvailablePanel Then
                    _availableFilterText &= ch
                Else
                    _selectedFilterText &= ch
                End If

                changed = True
            Next

            If changed Then
                ' Both filters are normalized again, not only the active one, so they stay in the
                ' same form the filter property setters store.
                _availableFilterText = DRAVOLIOTransferListPolicy.NormalizeItem(_availableFilterText)
                _selectedFilterText = DRAVOLIOTransferListPolicy.NormalizeItem(_selectedFilterText)
                ' The active panel scrolls back to its first row because the filtered row list its
                ' top index points into has just changed.
                If _activeAvailablePanel Then
                    _availableTopIndex = 0
                Else
                    _selectedTopIndex = 0
                End If

                InvalidateVisual()
            End If

            ' True only when at least one character was appended.
            Return changed
        End Function

        ''' <summary>
        ''' Determines whether this component wants Keyboard interaction state.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Both focus queries delegate to the composite-content focus policy with the class
            ' contract and the current visibility and enablement.
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        ''' <summary>
        ''' Determines whether this component wants pointer interaction state.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function
#End Region

#Region "Selection Mutation"
        ''' <summary>
        ''' Replaces both panel item sets and optionally notifies listeners.
        ''' </summary>
        Private Sub SetItemsInternal(ByVal availableItems As IEnumerable(Of String), ByVal selectedItems As IEnumerable(Of String), ByVal shouldRaise As Boolean)
            ' Both lists are emptied before refilling so the normalized input fully replaces
            ' earlier content; selection is then reclamped against the new counts.
            _available.Clear()
            _selected.Clear()
            _available.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(availableItems))
            _selected.AddRange(DRAVOLIOTransferListPolicy.NormalizeItems(selectedItems))
            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.SetItems")
            InvalidateVisual()
            ' Create passes False, so building a list raises no events; SetItems passes True and
            ' raises both.
            If shouldRaise Then
                RaiseSelectionChangedSafe()
                RaiseItemsTransferredSafe()
            End If
        End Sub

        ''' <summary>
        ''' Sets available selection.
        ''' </summary>
        Private Sub SetAvailableSelection(ByVal index As Integer, ByVal shouldRaise As Boolean)
            Dim previousIndex As Integer = _availableSelectedIndex
            ' The requested index is clamped against the full item count before it is compared, so
            ' a value that clamps to the current index changes nothing.
            Dim nextIndex As Integer = DRAVOLIOTransferListPolicy.ClampIndex(index, _available.Count)
            ' An unchanged selection returns early: no motion, no repaint and no event.
            If _availableSelectedIndex = nextIndex Then Return
            _availableSelectedIndex = nextIndex
            ' A valid selection here clears the selected panel's index, which keeps at most one
            ' panel selected; clearing to -1 leaves the other panel alone.
            If nextIndex >= 0 Then _selectedSelectedIndex = -1
            ' Scrolls the panel so the new selection is in view.
            _availableTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(_availableSelectedIndex, _availableTopIndex, _available.Count)
            ' The motion gets the old and new index and animates only when both are valid and
            ' differ.
            StartTransferListSelectionMotion(True, previousIndex, _availableSelectedIndex)
            InvalidateVisual()
            If shouldRaise Then RaiseSelectionChangedSafe()
        End Sub

        ''' <summary>
        ''' Sets selected selection.
        ''' </summary>
        Private Sub SetSelectedSelection(ByVal index As Integer, ByVal shouldRaise As Boolean)
            Dim previousIndex As Integer = _selectedSelectedIndex
            Dim nextIndex As Integer = DRAVOLIOTransferListPolicy.ClampIndex(index, _selected.Count)
            If _selectedSelectedIndex = nextIndex Then Return
            _selectedSelectedIndex = nextIndex
            ' Same rule as in SetAvailableSelection, mirrored: a valid selection here clears the
            ' available panel's index.
            If nextIndex >= 0 Then _availableSelectedIndex = -1
            _selectedTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(_selectedSelectedIndex, _selectedTopIndex, _selected.Count)
            StartTransferListSelectionMotion(False, previousIndex, _selectedSelectedIndex)
            InvalidateVisual()
            If shouldRaise Then RaiseSelectionChangedSafe()
        End Sub

        ''' <summary>
        ''' Moves one selected item between panel collections.
        ''' </summary>
        Private Sub MoveOne(ByVal source As List(Of String), ByVal target As List(Of String), ByVal sourceIndex As Integer, ByVal movingToTarget As Boolean)
            ' A source index out of range means nothing is selected, so the move is skipped; a
            ' target that already holds 512 items takes no more, and no event is raised in either
            ' case.
            If source Is Nothing OrElse target Is Nothing OrElse sourceIndex < 0 OrElse sourceIndex >= source.Count OrElse target.Count >= 512 Then Return
            Dim item As String = source(sourceIndex)
            source.RemoveAt(sourceIndex)
            ' The item is appended, so it always lands at the end of the target list wherever it
            ' came from.
            target.Add(item)
            ' The source selection is reclamped first because removing the item can leave the old
            ' index past the end of the source list.
            NormalizeSelectionAfterCollectionChange()
            If movingToTarget Then
                ' The moved item is selected in its new panel without an event of its own; that
                ' valid index also clears the source selection. Example: available A, B, C with
                ' index 2 and an empty target: C moves, the selected panel selects it and the
                ' available index becomes -1.
                SetSelectedSelection(target.Count - 1, False)
                ' The pulse takes a flag telling whether the row is in the available panel, so a
                ' move to the target pulses the selected panel with False.
                StartTransferListTransferPulse(False, target.Count - 1)
            Else
                SetAvailableSelection(target.Count - 1, False)
                StartTransferListTransferPulse(True, target.Count - 1)
            End If

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.MoveOne")
            InvalidateVisual()
            ' Events are raised once, after the lists, selection and layout request are all
            ' updated, with the selection notice first.
            RaiseSelectionChangedSafe()
            RaiseItemsTransferredSafe()
        End Sub

        ''' <summary>
        ''' Moves all items between panel collections.
        ''' </summary>
        Private Sub MoveAll(ByVal source As List(Of String), ByVal target As List(Of String), ByVal movingToTarget As Boolean)
            If source Is Nothing OrElse target Is Nothing OrElse source.Count = 0 Then Return
            ' Room left in the target under the 512-item cap. Example: target 510 and source 5
            ' give capacity 2, so the first two source items move and three stay.
            Dim capacity As Integer = Math.Max(0, 512 - target.Count)
            If capacity <= 0 Then Return
            For i As Integer = 0 To Math.Min(capacity, source.Count) - 1
                ' Taking index 0 on each pass keeps the source order in the target.
                target.Add(source(0))
                source.RemoveAt(0)
            Next

            NormalizeSelectionAfterCollectionChange()
            ' Unlike MoveOne, no item is selected in the target; only the last appended row
            ' pulses.
            If target.Count > 0 Then StartTransferListTransferPulse(Not movingToTarget, target.Count - 1)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTransferList.MoveAll")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseItemsTransferredSafe()
        End Sub

        ''' <summary>
        ''' Normalizes selected indexes after item collection changes.
        ''' </summary>
        Private Sub NormalizeSelectionAfterCollectionChange()
            ' Both indexes are reclamped to the new counts; if both stay valid, the available one
            ' wins and the selected panel's index is cleared.
            _availableSelectedIndex = DRAVOLIOTransferListPolicy.ClampIndex(_availableSelectedIndex, _available.Count)
            _selectedSelectedIndex = DRAVOLIOTransferListPolicy.ClampIndex(_selectedSelectedIndex, _selected.Count)
            If _availableSelectedIndex >= 0 Then _selectedSelectedIndex = -1
            ' Both top indexes are recomputed so each panel's selection stays in view after counts
            ' change.
            _availableTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(_availableSelectedIndex, _availableTopIndex, _available.Count)
            _selectedTopIndex = DRAVOLIOTransferListPolicy.EnsureVisibleTopIndex(_selectedSelectedIndex, _selectedTopIndex, _selected.Count)
        End Sub

        ''' <summary>
        ''' Determines whether add one can run.
        ''' </summary>
        Private Function CanAddOne() As Boolean
            ' The index is checked against the current count; hit testing and the rail buttons use
            ' this to decide whether Add one is enabled.
            Return _availableSelectedIndex >= 0 AndAlso _availableSelectedIndex < _available.Count
        End Function

        ''' <summary>
        ''' Determines whether remove one can run.
        ''' </summary>
        Private Function CanRemoveOne() As Boolean
            Return _selectedSelectedIndex >= 0 AndAlso _selectedSelectedIndex < _selected.Count
        End Function

        ''' <summary>
        ''' Executes a transfer action.
        ''' </summary>
        Private Sub ExecuteAction(ByVal action As TransferAction)
            Select Case action
                Case TransferAction.AddOne
                    MoveSelectedToTarget()
                Case TransferAction.AddAll
                    MoveAllToTarget()
                Case TransferAction.RemoveOne
                    MoveTargetToAvailable()
                Case TransferAction.RemoveAll
                    MoveAllToAvailable()
            End Select
        End Sub
#End Region

#Region "Hit Testing And Filters"
        ''' <summary>
        ''' Hit-tests toolbar actions.
        ''' </summary>
        Private Function HitTestAction(ByVal pt As SKPoint) As TransferAction
            ' Buttons are tested in a fixed order and match only when usable, so a disabled button
            ' yields None and can be neither hovered nor pressed.
            If _addOneRect.Contains(pt.X, pt.Y) AndAlso CanAddOne() Then Return TransferAction.AddOne
            If _addAllRect.Contains(pt.X, pt.Y) AndAlso _available.Count > 0 Then Return TransferAction.AddAll
            If _removeOneRect.Contains(pt.X, pt.Y) AndAlso CanRemoveOne() Then Return TransferAction.RemoveOne
            If _removeAllRect.Contains(pt.X, pt.Y) AndAlso _selected.Count > 0 Then Return TransferAction.RemoveAll
            Return TransferAction.None
        End Function

        ''' <summary>
        ''' Hit-tests visible list rows.
        ''' </summary>
        Private Function HitTestRow(ByVal pt As SKPoint) As RowHit
            ' The available panel is tested first; a miss falls through to the selected panel, so
            ' the result always names the panel it came from.
            Dim available As RowHit = HitTestRows(pt, True, _availablePanelRect, _available, _availableTopIndex)
            If available.Index >= 0 Then Return available
            Return HitTestRows(pt, False, _selectedPanelRect, _selected, _selectedTopIndex)
        End Function

        ''' <summary>
        ''' Hit-tests rows inside one panel.
        ''' </summary>
        Private Function HitTestRows(ByVal pt As SKPoint, ByVal availablePanel As Boolean, ByVal panelRect As SKRect, ByVal source As List(Of String), ByVal topIndex As Integer) As RowHit
            ' Points outside the panel or over an empty list miss with index -1.
            If Not panelRect.Contains(pt.X, pt.Y) OrElse source Is Nothing OrElse source.Count = 0 Then Return New RowHit(False, -1)
            Dim dpi As Single = Math.Max(1.0F, _lastDpi)
            ' Geometry comes from the plan stored by the last Render; before any render a plan is
            ' built from an empty size context so the math still has values.
            Dim plan As DRAVOLIOTransferListLayoutPlan = If(_lastLayoutPlan, DRAVOLIOTransferListLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, SizeIntent, DRAVOLIOTransferListLayoutPlan.Thresholds)))
            Dim padding As Single = plan.PanelPaddingPx
            ' The rows area must match DrawPanel exactly, a title band of 30 times dpi times
            ' chrome scale, a gap, then the optional search box, or clicks land on the wrong row.
            ' Example: panel top 100, padding 12, dpi 1, chrome scale 1, gap 4 give rows starting
            ' at 146, or 178 with a 28 px search box.
            Dim titleHeight As Single = 30.0F * dpi * plan.ResponsiveProfile.ChromeScale
            Dim rowsTop As Single = panelRect.Top + padding + titleHeight + plan.RowGapPx
            If plan.ShowSearch AndAlso plan.SearchHeightPx > 1.0F Then rowsTop += plan.SearchHeightPx + plan.RowGapPx
            Dim rowsLeft As Single = panelRect.Left + padding
            Dim rowsRight As Single = panelRect.Right - padding
            If pt.X < rowsLeft OrElse pt.X > rowsRight OrElse pt.Y < rowsTop Then Return New RowHit(False, -1)
            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            ' Each slot is one row height plus one gap. Continuing the example with row height 28:
            ' y = 210 gives floor(32 / 32) = 1, the second visible row; y = 207 gives row 0, but
            ' 207 is below that row's bottom at 206, so the gap test below rejects it.
            Dim localRow As Integer = CInt(Math.Floor((pt.Y - rowsTop) / Math.Max(1.0F, rowHeight + rowGap)))
            ' Rows come from the filtered list, so the returned index is the item's position in
            ' the full list, not in the filtered view.
            Dim visibleIndexes As List(Of Integer) = BuildVisibleIndexes(source, If(availablePanel, _availableFilterText, _selectedFilterText))
            ' The scroll offset is clamped to the filtered count so a stale top index left from
            ' before filtering cannot skip past every row.
            Dim safeTop As Integer = Math.Max(0, Math.Min(topIndex, Math.Max(0, visibleIndexes.Count - 1)))
            ' Slots beyond MaxVisibleRows or beyond the end of the filtered list are misses.
            If localRow < 0 OrElse localRow >= plan.MaxVisibleRows OrElse safeTop + localRow < 0 OrElse safeTop + localRow >= visibleIndexes.Count Then Return New RowHit(False, -1)
            Dim itemTop As Single = rowsTop + localRow * (rowHeight + rowGap)
            If pt.Y > itemTop + rowHeight Then Return New RowHit(False, -1)
            Return New RowHit(availablePanel, visibleIndexes(safeTop + localRow))
        End Function

        ''' <summary>
        ''' Builds the filtered item index list for a panel.
        ''' </summary>
        Private Function BuildVisibleIndexes(ByVal source As List(Of String), ByVal filterText As String) As List(Of Integer)
            Dim result As New List(Of Integer)()
            If source Is Nothing Then Return result
            ' A null filter counts as empty, and trimming makes a filter of only spaces match
            ' everything.
            Dim filter As String = If(filterText, String.Empty).Trim()
            For i As Integer = 0 To source.Count - 1
                ' Matching is a case-insensitive ordinal substring test; an empty filter keeps
                ' every index.
                If filter.Length = 0 OrElse source(i).IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 Then result.Add(i)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Insets a rectangle horizontally.
        ''' </summary>
        Private Shared Function InsetHorizontal(ByVal rect As SKRect, ByVal insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top, rect.Right - insetPx, rect.Bottom)
        End Function

        ''' <summary>
        ''' Insets a rectangle using one logical padding value.
        ''' </summary>
        Private Shared Function Inset(ByVal rect As SKRect, ByVal insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function
#End Region

#Region "Runtime State"
        ''' <summary>
        ''' Trims active filter back.
        ''' </summary>
        Private Function TrimActiveFilterBack() As Boolean
            If _activeAvailablePanel Then
                ' An empty filter returns False so Backspace is not consumed; otherwise the last
                ' character is dropped and the panel scrolls back to its first row.
                If _availableFilterText.Length = 0 Then Return False
                _availableFilterText = _availableFilterText.Substring(0, _availableFilterText.Length - 1)
                _availableTopIndex = 0
            Else
                If _selectedFilterText.Length = 0 Then Return False
                _selectedFilterText = _selectedFilterText.Substring(0, _selectedFilterText.Length - 1)
                _selectedTopIndex = 0
            End If

            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Clears active filter.
        ''' </summary>
        Private Function ClearActiveFilter() As Boolean
            If _activeAvailablePanel Then
                ' An empty filter returns False so Delete and Escape can fall through; otherwise
                ' the filter is emptied and the panel scrolls back to its first row.
                If _availableFilterText.Length = 0 Then Return False
                _availableFilterText = String.Empty
                _availableTopIndex = 0
            Else
                If _selectedFilterText.Length = 0 Then Return False
                _selectedFilterText = String.Empty
                _selectedTopIndex = 0
            End If

            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Clears transient pointer state.
        ''' </summary>
        Private Sub ResetPointerState()
            ' Returns early when nothing is hovered or pressed, so leaving an idle control causes
            ' no repaint.
            If _hoverAction = TransferAction.None AndAlso _pressedAction = TransferAction.None AndAlso _hoverRow.Index < 0 AndAlso _pressedRow.Index < 0 Then Return
            _hoverAction = TransferAction.None
            _pressedAction = TransferAction.None
            _hoverRow = New RowHit(False, -1)
            _pressedRow = New RowHit(False, -1)
            InvalidateVisual()
        End Sub

#End Region

    End Class

End Namespace
