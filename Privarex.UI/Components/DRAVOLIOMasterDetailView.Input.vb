' Handles pointer, wheel and keyboard input, selection and scrolling helpers, binding to an
' external items source, and view snapshots. Mouse handlers hit-test against _hits and track hover
' and press. A selection is committed only when a left press and its release land on the same
' item. Keys and paging go through MoveBy into SetSelectedIndex, which bounds the index, scrolls
' it into view, starts the slide and raises SelectedItemChanged. A bound source is projected into
' _items by RebuildMasterDetailFromSource and ReplaceMasterDetailProjection, which read fields by
' name through TryResolveMasterDetailField; any manual change cuts that link first.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports Privarex.UI.Composition
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hit As MasterDetailItemHit = HitTest(ptPx)
            ' A miss sets hover to -1. The view repaints only when the hovered row changes, so
            ' moving within one row costs nothing.
            Dim newHoverIndex As Integer = If(hit Is Nothing, -1, hit.Index)
            If newHoverIndex <> _hoverIndex Then
                _hoverIndex = newHoverIndex
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled; other buttons return False and stay unhandled.
            If button <> CInt(MouseButtons.Left) Then Return False
            Dim hit As MasterDetailItemHit = HitTest(ptPx)
            ' A press that misses every item still counts as handled if it lands inside the
            ' content rectangle, so clicks on padding or empty space are consumed. Nothing is
            ' recorded as pressed in that case.
            If hit Is Nothing Then Return _contentRect.Contains(ptPx.X, ptPx.Y)
            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The press is cleared before the hit test, so every release ends the press state
            ' whichever branch returns.
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1
            Dim hit As MasterDetailItemHit = HitTest(ptPx)
            ' Press and release must be on the same row, so dragging off a row before releasing
            ' cancels the click. A release with no prior press has pressed = -1 and never matches.
            If hit IsNot Nothing AndAlso hit.Index = pressed Then
                SetSelectedIndex(hit.Index, True)
                Return True
            End If
            ' Repaints to drop the pressed look even though nothing was selected.
            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Leaving the control clears both hover and press, so a later release outside the
            ' control selects nothing.
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ' Cancel drops only the press; hover stays until the next move or leave.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Losing host focus drops only the press state, as cancel does.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' Wheel input is claimed only over the master pane, and only when there are more items
            ' than fit.
            Return Visible AndAlso Enabled AndAlso _masterRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableMasterViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            ' Even inside the pane, the wheel is declined when the viewport already sits at the
            ' end the delta points to.
            Return CanScrollMasterViewport(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollMasterViewport(delta) Then Return
            ' Each event moves exactly one row whatever the delta size: negative toward later rows
            ' up to the max top, positive back toward row 0. Example: with 20 items and 7 visible
            ' the max top is 13, so at _topIndex 13 a negative delta is already refused. Scrolling
            ' never changes the selection.
            If delta < 0 Then
                _topIndex = Math.Min(ResolveMasterViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            Else
                Return
            End If
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            ' A disabled or empty view leaves every key unhandled.
            If Not Enabled OrElse _items.Count = 0 Then Return False
            Select Case keyCode
                Case Keys.Left, Keys.Up
                    ' Left and Up step back one item. In right-to-left layout Left steps forward
                    ' instead, while Up and Down are never mirrored.
                    MoveBy(If(DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Left, 1, -1))
                    Return True
                Case Keys.Right, Keys.Down
                    MoveBy(If(DRAVOLIOMasterDetailViewPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Right, -1, 1))
                    Return True
                Case Keys.Home
                    ' Home and End go through SetSelectedIndex, so the viewport follows, and the
                    ' event fires only if the selection actually moved.
                    SetSelectedIndex(0, True)
                    Return True
                Case Keys.[End]
                    SetSelectedIndex(_items.Count - 1, True)
                    Return True
                Case Keys.PageUp
                    ' Pages by the visible row count from the last layout, at least 1. MoveBy
                    ' bounds the landing index.
                    MoveBy(-Math.Max(1, _lastVisibleCount))
                    Return True
                Case Keys.PageDown
                    MoveBy(Math.Max(1, _lastVisibleCount))
                    Return True
            End Select
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Private Sub MoveBy(delta As Integer)
            ' An empty list is a no-op. Otherwise the target index is bounded by the policy's
            ' ClampIndex with the item count.
            If _items.Count <= 0 Then Return
            SetSelectedIndex(DRAVOLIOMasterDetailViewPolicy.ClampIndex(_selectedIndex + delta, _items.Count), True)
        End Sub

        Private Function HasScrollableMasterViewport() As Boolean
            ' More items than the last visible count means there is something to scroll. With 7
            ' visible, 8 items is the first scrollable case.
            Return _items.Count > Math.Max(0, _lastVisibleCount)
        End Function

        Private Function ResolveMasterViewportMaxTop() As Integer
            ' Highest top row that still fills the viewport: Count minus visible rows, never below
            ' 0. Example: 10 items with 7 visible give 3. A visible count of 0 is treated as 1,
            ' giving Count - 1.
            Return Math.Max(0, _items.Count - Math.Max(1, _lastVisibleCount))
        End Function

        ''' <summary>
        ''' Negative delta means toward later rows and is possible while below the max top. Positive
        ''' means back toward row 0 and is possible while above it. Zero never scrolls.
        ''' </summary>
        Private Function CanScrollMasterViewport(delta As Integer) As Boolean
            If Not HasScrollableMasterViewport() Then Return False
            Dim maxTop As Integer = ResolveMasterViewportMaxTop()
            If delta < 0 Then
                Return _topIndex < maxTop
            End If
            If delta > 0 Then
                Return _topIndex > 0
            End If
            Return False
        End Function

        Private Sub SetSelectedIndex(index As Integer, shouldRaiseSelectionEvent As Boolean)
            ' A negative result from ClampIndex clears the selection and any slide, and raises no
            ' event.
            Dim normalized As Integer = DRAVOLIOMasterDetailViewPolicy.ClampIndex(index, _items.Count)
            If normalized < 0 Then
                StopSelectionMotion()
                _selectedIndex = -1
                Return
            End If

            Dim previousIndex As Integer = _selectedIndex
            ' Compared before assignment, so re-selecting the current row neither animates nor
            ' raises SelectedItemChanged. It is still scrolled into view and repainted.
            Dim selectedChanged As Boolean = normalized <> _selectedIndex
            _selectedIndex = normalized
            ' The policy moves the top row so the selection stays visible, using the visible row
            ' count from the last layout.
            _topIndex = DRAVOLIOMasterDetailViewPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)

            If selectedChanged Then
                ' The slide runs from the old row to the new one. StartSelectionMotion skips it
                ' when the old index is -1.
                StartSelectionMotion(previousIndex, normalized)
            End If

            InvalidateVisual()

            ' The flag lets callers move the selection without an event; every call shown passes
            ' True.
            If selectedChanged AndAlso shouldRaiseSelectionEvent Then
                RaiseSelectedItemChangedSafe()
            End If
        End Sub

        Private Sub NormalizeViewState()
            ' Restores the view rules after a bulk rebuild. An empty list means no selection and
            ' top row 0. Otherwise the selection is bounded and the top row adjusted to keep it
            ' visible.
            If _items.Count = 0 Then
                StopSelectionMotion()
                _selectedIndex = -1
                _topIndex = 0
                Return
            End If
            _selectedIndex = DRAVOLIOMasterDetailViewPolicy.ClampIndex(_selectedIndex, _items.Count)
            _topIndex = DRAVOLIOMasterDetailViewPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)
        End Sub

        Private Function FindItemIndex(itemKey As String) As Integer
            ' The lookup key goes through the same NormalizeKey as stored keys (fallback index 1)
            ' and is then compared ordinally. Keys differing only in case do not match here, even
            ' though projection treats them as duplicates.
            Dim key As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(itemKey, "item", 1)
            For i As Integer = 0 To _items.Count - 1
                If String.Equals(_items(i).Key, key, StringComparison.Ordinal) Then Return i
            Next
            Return -1
        End Function

        Friend ReadOnly Property HasMasterDetailSource As Boolean
            Get
                ' A source counts as attached only with a definition whose IsValid is True.
                Return _masterDetailItemsSource IsNot Nothing AndAlso _masterDetailSourceDefinition IsNot Nothing AndAlso _masterDetailSourceDefinition.IsValid
            End Get
        End Property

        Friend ReadOnly Property MasterDetailSourceRevision As Integer
            Get
                Return _masterDetailSourceRevision
            End Get
        End Property

        Friend Function SetMasterDetailSource(source As DataBinding.IMASItemsSource, definition As DataBinding.DRAVOLIOMasterDetailSourceDefinition, Optional reason As String = "") As DRAVOLIOMasterDetailView
            ' A missing source, or a missing or invalid definition, unbinds the view instead of
            ' failing.
            If source Is Nothing OrElse definition Is Nothing OrElse Not definition.IsValid Then
                Return ClearMasterDetailSource(reason)
            End If

            ' The previous source is unhooked first, so its Changed event no longer rebuilds this
            ' view.
            DetachMasterDetailSource()
            _masterDetailItemsSource = source
            _masterDetailSourceDefinition = definition
            AddHandler _masterDetailItemsSource.Changed, AddressOf OnMasterDetailSourceChanged
            ' If(reason, ...) uses the method name only when Nothing is passed. The default empty
            ' string is passed through as is.
            RebuildMasterDetailFromSource(If(reason, NameOf(DRAVOLIOMasterDetailView) & ".SetMasterDetailSource"))
            Return Me
        End Function

        Friend Function ClearMasterDetailSource(Optional reason As String = "") As DRAVOLIOMasterDetailView
            ' With nothing bound this returns at once and raises no event.
            If _masterDetailItemsSource Is Nothing AndAlso _masterDetailSourceDefinition Is Nothing Then Return Me
            ' Only the link and the revision are dropped. The currently projected items stay and
            ' behave as manual items.
            DetachMasterDetailSource()
            _masterDetailSourceDefinition = Nothing
            _masterDetailSourceRevision = -1
            InvalidateVisual()
            RaiseMasterDetailChangedSafe()
            Return Me
        End Function

        Friend Function GetProjectedMasterDetailKeys() As IReadOnlyList(Of String)
            Return GetItemKeys()
        End Function

        Private Sub OnMasterDetailSourceChanged(sender As Object, e As DataBinding.DRAVOLIOItemsSourceChangedEventArgs)
            ' Ignores events whose sender is not the currently attached source.
            If Not Object.ReferenceEquals(sender, _masterDetailItemsSource) Then Return
            Dim reason As String = NameOf(DRAVOLIOMasterDetailView) & ".SourceChanged"
            ' The change's own reason is preferred when it is non-empty. It is forwarded to the
            ' empty-state message and the projection.
            If e IsNot Nothing AndAlso e.Change IsNot Nothing AndAlso e.Change.Reason.Length > 0 Then
                reason = e.Change.Reason
            End If
            RebuildMasterDetailFromSource(reason)
        End Sub

        Private Sub RebuildMasterDetailFromSource(reason As String)
            ' Without a usable binding, the view is emptied with revision -1.
            If _masterDetailItemsSource Is Nothing OrElse _masterDetailSourceDefinition Is Nothing OrElse Not _masterDetailSourceDefinition.IsValid Then
                ReplaceMasterDetailProjection(New List(Of MasterDetailItemState)(), -1, reason)
                Return
            End If

            Dim snapshot As DataBinding.DRAVOLIOItemsSourceSnapshot = Nothing
            ' A snapshot failure is swallowed and the error state set. The snapshot stays Nothing
            ' and falls into the empty branch below.
            Try
                snapshot = _masterDetailItemsSource.Snapshot()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOMasterDetailView) & ".SourceSnapshot", NameOf(RebuildMasterDetailFromSource),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MasterDetailView\DRAVOLIOMasterDetailView.DataSource.vb", 83)
                SetMasterDetailErrorState("Unable to read the master/detail source snapshot.", NameOf(DRAVOLIOMasterDetailView) & ".SourceSnapshot")
            End Try
            If snapshot Is Nothing Then
                ' Keeps the error message from a failed snapshot instead of overwriting it with
                ' the empty message.
                If _masterDetailContentState <> DRAVOLIOMasterDetailContentStateKind.Faulted Then
                    SetMasterDetailEmptyState("No master/detail source items are available.", reason)
                End If
                ' Uses the source's current Revision, since there is no snapshot to take it from.
                ReplaceMasterDetailProjection(New List(Of MasterDetailItemState)(), _masterDetailItemsSource.Revision, reason)
                Return
            End If

            Dim projectedItems As List(Of MasterDetailItemState) = New List(Of MasterDetailItemState)()
            ' The set is case-insensitive, so keys differing only in case get a suffix instead of
            ' colliding.
            Dim usedKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To snapshot.Items.Count - 1
                ' Projection stops after 5000 items, far above the 96-item cap that AddItem
                ' applies.
                If projectedItems.Count >= 5000 Then Exit For
                Dim sourceItem As DataBinding.DRAVOLIOItemsSourceItem = snapshot.Items(i)
                If sourceItem Is Nothing Then Continue For
                Dim titleValue As Object = Nothing
                Dim detailValue As Object = Nothing
                Dim hasTitle As Boolean = TryResolveMasterDetailField(sourceItem.Item, _masterDetailSourceDefinition.TitleField, titleValue)
                Dim hasDetailText As Boolean = TryResolveMasterDetailField(sourceItem.Item, _masterDetailSourceDefinition.DetailTextField, detailValue)
                ' An item is skipped only when neither the title field nor the detail text field
                ' resolves; either one is enough. A field that is found but holds Nothing still
                ' counts as resolved.
                If Not hasTitle AndAlso Not hasDetailText Then Continue For

                Dim keyValue As Object = Nothing
                Dim rawKey As String = String.Empty
                ' The key field is optional. A missing, unresolved or blank value falls back to
                ' the source item's StableKey.
                If _masterDetailSourceDefinition.KeyField.Length > 0 AndAlso TryResolveMasterDetailField(sourceItem.Item, _masterDetailSourceDefinition.KeyField, keyValue) Then
                    rawKey = Convert.ToString(keyValue, System.Globalization.CultureInfo.CurrentCulture)
                End If
                If rawKey Is Nothing OrElse rawKey.Trim().Length = 0 Then
                    rawKey = sourceItem.StableKey
                End If

                ' Count + 1 is the 1-based position of the projected item, used when a fallback
                ' key has to be built.
                Dim itemKey As String = ResolveUniqueMasterDetailKey(rawKey, "item", projectedItems.Count + 1, usedKeys)
                Dim subtitleValue As Object = Nothing
                Dim detailTitleValue As Object = Nothing
                Dim badgeValue As Object = Nothing
                Dim subtitle As String = String.Empty
                Dim detailTitle As String = String.Empty
                Dim badgeText As String = String.Empty

                If _masterDetailSourceDefinition.SubtitleField.Length > 0 AndAlso TryResolveMasterDetailField(sourceItem.Item, _masterDetailSourceDefinition.SubtitleField, subtitleValue) Then
                    subtitle = Convert.ToString(subtitleValue, System.Globalization.CultureInfo.CurrentCulture)
                End If
                If _masterDetailSourceDefinition.DetailTitleField.Length > 0 AndAlso TryResolveMasterDetailField(sourceItem.Item, _masterDetailSourceDefinition.DetailTitleField, detailTitleValue) Then
                    detailTitle = Convert.ToString(detailTitleValue, System.Globalization.CultureInfo.CurrentCulture)
                End If
                If _masterDetailSourceDefinition.BadgeTextField.Length > 0 AndAlso TryResolveMasterDetailField(sourceItem.Item, _masterDetailSourceDefinition.BadgeTextField, badgeValue) Then
                    badgeText = Convert.ToString(badgeValue, System.Globalization.CultureInfo.CurrentCulture)
                End If

                ' An unresolved title or detail text becomes an empty string before normalization.
                ' NormalizeDetailTitle also receives the raw title.
                Dim title As String = If(hasTitle, Convert.ToString(titleValue, System.Globalization.CultureInfo.CurrentCulture), String.Empty)
                Dim detailText As String = If(hasDetailText, Convert.ToString(detailValue, System.Globalization.CultureInfo.CurrentCulture), String.Empty)
                projectedItems.Add(New MasterDetailItemState(itemKey, DRAVOLIOMasterDetailViewPolicy.NormalizeItemTitle(title), DRAVOLIOMasterDetailViewPolicy.NormalizeSubtitle(subtitle), DRAVOLIOMasterDetailViewPolicy.NormalizeDetailTitle(detailTitle, title), DRAVOLIOMasterDetailViewPolicy.NormalizeDetailText(detailText), DRAVOLIOMasterDetailViewPolicy.NormalizeBadgeText(badgeText)))
            Next

            If projectedItems.Count = 0 Then
                SetMasterDetailEmptyState("No master/detail items match the current source definition.", reason)
            End If
            ReplaceMasterDetailProjection(projectedItems, snapshot.Revision, reason)
        End Sub

        Private Sub ReplaceMasterDetailProjection(items As List(Of MasterDetailItemState), revision As Integer, reason As String)
            ' Guards against re-entry. If a subscriber to the events raised below triggers another
            ' rebuild, that nested call returns without applying. While the flag is set, it also
            ' stops manual-change methods from detaching the source.
            If _isProjectingMasterDetailSource Then Return
            _isProjectingMasterDetailSource = True
            Try
                ' The selected key and top row are captured before clearing, so they can be
                ' restored against the new items.
                Dim oldSelectedKey As String = SelectedItemKey
                Dim oldTopIndex As Integer = _topIndex
                _items.Clear()
                _hits.Clear()
                _selectedIndex = -1
                _hoverIndex = -1
                _pressedIndex = -1
                _topIndex = 0

                If items IsNot Nothing Then
                    For Each item As MasterDetailItemState In items
                        If item Is Nothing Then Continue For
                        ' A second 5000-item cap for callers that pass longer lists. Nothing
                        ' entries are dropped.
                        If _items.Count >= 5000 Then Exit For
                        _items.Add(item)
                    Next
                End If

                _masterDetailSourceRevision = revision
                ' The old scroll position is kept but bounded by the new list. Example: old top
                ' 10, 12 new items and 7 visible give a max top of 5, so the top row becomes 5.
                _topIndex = Math.Max(0, Math.Min(oldTopIndex, ResolveMasterViewportMaxTop()))
                ' The selection follows its key if that key survived. Otherwise it falls back to
                ' the first item.
                If oldSelectedKey.Length > 0 Then
                    Dim selectedIndex As Integer = FindItemIndex(oldSelectedKey)
                    If selectedIndex >= 0 Then _selectedIndex = selectedIndex
                End If
                If _selectedIndex < 0 AndAlso _items.Count > 0 Then _selectedIndex = 0
                NormalizeViewState()
                If _items.Count > 0 Then
                    ' Items arriving clear any earlier empty or error message. An empty result
                    ' sets the empty message unless the view is faulted.
                    ClearMasterDetailStatusState(NameOf(DRAVOLIOMasterDetailView) & ".SourceProjectionLoaded")
                ElseIf _masterDetailContentState <> DRAVOLIOMasterDetailContentStateKind.Faulted Then
                    SetMasterDetailEmptyState("No master/detail items match the current source definition.", reason)
                End If
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMasterDetailView) & ".ReplaceSourceProjection")
                InvalidateVisual()
                ' Both events fire on every projection, even when the selected item did not
                ' change.
                RaiseMasterDetailChangedSafe()
                RaiseSelectedItemChangedSafe()
            Finally
                ' Finally resets the guard even if a handler or normalization throws.
                _isProjectingMasterDetailSource = False
            End Try
        End Sub

        Private Sub DetachMasterDetailSource()
            If _masterDetailItemsSource IsNot Nothing Then
                ' RemoveHandler with a fresh AddressOf still removes the handler, because VB
                ' delegates compare equal by target and method.
                RemoveHandler _masterDetailItemsSource.Changed, AddressOf OnMasterDetailSourceChanged
            End If
            _masterDetailItemsSource = Nothing
        End Sub

        Private Sub ClearMasterDetailSourceLinkForManualMutation()
            ' Does nothing while a projection is running or when nothing is bound. Otherwise the
            ' view becomes a plain manual list.
            If _isProjectingMasterDetailSource OrElse _masterDetailItemsSource Is Nothing Then
                Return
            End If
            DetachMasterDetailSource()
            _masterDetailSourceDefinition = Nothing
            _masterDetailSourceRevision = -1
        End Sub

        Private Shared Function ResolveUniqueMasterDetailKey(rawKey As String, fallbackPrefix As String, index As Integer, usedKeys As HashSet(Of String)) As String
            ' An unused normalized key is returned as is. Otherwise suffixes -2, -3 and so on are
            ' tried, after cutting keys longer than 56 characters to 56. Example: if "order" is
            ' taken, the next tries are "order-2", then "order-3". All checks follow usedKeys'
            ' case-insensitive comparer.
            Dim key As String = DRAVOLIOMasterDetailViewPolicy.NormalizeKey(rawKey, fallbackPrefix, index)
            If usedKeys Is Nothing Then Return key
            If usedKeys.Contains(key) = False Then
                usedKeys.Add(key)
                Return key
            End If

            For suffix As Integer = 2 To 99999
                Dim candidate As String = key
                If candidate.Length > 56 Then candidate = candidate.Substring(0, 56)
                candidate &= "-" & suffix.ToString(System.Globalization.CultureInfo.InvariantCulture)
                If usedKeys.Contains(candidate) = False Then
                    usedKeys.Add(candidate)
                    Return candidate
                End If
            Next

            ' Once every suffix is taken, this falls back to a key built from the prefix, which is
            ' neither checked against nor added to usedKeys.
            Return DRAVOLIOMasterDetailViewPolicy.NormalizeKey(fallbackPrefix, fallbackPrefix, index)
        End Function

        ''' <summary>
        ''' Lookups run in this order, and the first hit wins: the binding record's own field
        ''' lookup, a string-keyed generic dictionary, a non-generic dictionary, a public instance
        ''' property (case-insensitive, non-indexed), then a public field.
        ''' </summary>
        Private Shared Function TryResolveMasterDetailField(item As Object, fieldName As String, ByRef value As Object) As Boolean
            value = Nothing
            Dim name As String = If(fieldName, String.Empty).Trim()
            ' A Nothing item or a blank name counts as not found, with value Nothing.
            If item Is Nothing OrElse name.Length = 0 Then Return False

            Dim record As DataBinding.DRAVOLIOMasterDetailSourceRecord = TryCast(item, DataBinding.DRAVOLIOMasterDetailSourceRecord)
            If record IsNot Nothing AndAlso record.TryGetField(name, value) Then Return True

            Dim genericDictionary As IDictionary(Of String, Object) = TryCast(item, IDictionary(Of String, Object))
            If genericDictionary IsNot Nothing AndAlso genericDictionary.TryGetValue(name, value) Then Return True

            Dim dictionary As IDictionary = TryCast(item, IDictionary)
            If dictionary IsNot Nothing AndAlso dictionary.Contains(name) Then
                value = dictionary(name)
                Return True
            End If

            Dim bindingFlags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.IgnoreCase
            Dim itemType As Type = item.GetType()
            Dim propertyInfo As System.Reflection.PropertyInfo = itemType.GetProperty(name, bindingFlags)
            ' Indexed properties are skipped because they cannot be read without arguments.
            If propertyInfo IsNot Nothing AndAlso propertyInfo.GetIndexParameters().Length = 0 Then
                value = propertyInfo.GetValue(item, Nothing)
                Return True
            End If

            Dim fieldInfo As System.Reflection.FieldInfo = itemType.GetField(name, bindingFlags)
            If fieldInfo IsNot Nothing Then
                value = fieldInfo.GetValue(item)
                Return True
            End If

            Return False
        End Function

        Public Function CreateViewSnapshot() As DRAVOLIOMasterDetailViewSnapshot
            Dim items As List(Of DRAVOLIOMasterDetailItemSnapshot) = New List(Of DRAVOLIOMasterDetailItemSnapshot)()
            For Each item As MasterDetailItemState In _items
                If item Is Nothing Then Continue For
                items.Add(New DRAVOLIOMasterDetailItemSnapshot(item.Key, item.Title, item.Subtitle, item.DetailTitle, item.DetailText, item.BadgeText))
            Next
            ' Captures items, title, selected key and top row. Hover, press and slide state are
            ' not saved.
            Return New DRAVOLIOMasterDetailViewSnapshot(1, _title, SelectedItemKey, _topIndex, items)
        End Function

        Public Function RestoreViewSnapshot(snapshot As DRAVOLIOMasterDetailViewSnapshot) As Boolean
            If snapshot Is Nothing Then Return False
            ' Restoring replaces the manual items, so any bound source is detached first.
            ClearMasterDetailSourceLinkForManualMutation()

            _items.Clear()
            _hits.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0

            Dim usedKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each itemSnapshot As DRAVOLIOMasterDetailItemSnapshot In snapshot.Items
                If itemSnapshot Is Nothing Then Continue For
                ' Restored lists follow the 96-item manual cap, not the 5000 projection cap; extra
                ' snapshot items are dropped.
                If _items.Count >= 96 Then Exit For
                Dim itemKey As String = ResolveUniqueMasterDetailKey(itemSnapshot.Key, "item", _items.Count + 1, usedKeys)
                ' Snapshot texts are stored as given, without the item normalizers AddItem
                ' applies. Only keys and the view title are normalized.
                _items.Add(New MasterDetailItemState(itemKey, itemSnapshot.Title, itemSnapshot.Subtitle, itemSnapshot.DetailTitle, itemSnapshot.DetailText, itemSnapshot.BadgeText))
            Next

            _title = DRAVOLIOMasterDetailViewPolicy.NormalizeTitle(snapshot.Title)
            ' The top row is bounded after the items are added, so it fits the restored list.
            _topIndex = Math.Max(0, Math.Min(snapshot.TopIndex, ResolveMasterViewportMaxTop()))
            If snapshot.SelectedItemKey.Length > 0 Then
                Dim selectedIndex As Integer = FindItemIndex(snapshot.SelectedItemKey)
                If selectedIndex >= 0 Then _selectedIndex = selectedIndex
            End If
            If _selectedIndex < 0 AndAlso _items.Count > 0 Then _selectedIndex = 0
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOMasterDetailView) & "." & NameOf(RestoreViewSnapshot))
            InvalidateVisual()
            RaiseMasterDetailChangedSafe()
            RaiseSelectedItemChangedSafe()
            ' Any non-null snapshot counts as restored, even one with no items.
            Return True
        End Function

        Public Function ResetMasterViewport() As DRAVOLIOMasterDetailView
            ' Scrolls to the first row without moving the selection, which can leave the selected
            ' item off-screen.
            _topIndex = 0
            InvalidateVisual()
            Return Me
        End Function

        Friend Function HasViewSnapshotForTests() As Boolean
            Dim snapshot As DRAVOLIOMasterDetailViewSnapshot = CreateViewSnapshot()
            ' Checks that the snapshot carries one entry per stored item.
            Return snapshot IsNot Nothing AndAlso snapshot.Items.Count = _items.Count
        End Function

    End Class

End Namespace
