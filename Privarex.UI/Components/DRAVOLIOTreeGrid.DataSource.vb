' Connects the tree grid to an external items source and keeps its sort and filter projection.
' SetItemsSource subscribes to the source's Changed event. Each change first tries an incremental
' add, remove or replace on the row tree. If that is refused, RebuildRowsFromItemsSource snapshots
' the source, assigns unique normalized keys, remaps parent keys and passes the descriptors to
' ReplaceRowsFromSource. The _isProjectingSource flag guards that rebuild, and the incremental
' paths and ClearItemsSourceLinkForManualMutation stand aside while it is set. Sorting reorders
' the row lists in place, while filtering is applied only when BuildVisibleRows walks the tree
' through AppendVisibleRowIfAllowed.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid

        ''' <summary>
        ''' True while a source is attached. ClearItemsSource, the manual row additions and
        ''' ClearRows detach it; after that the rows remain but no longer follow the source.
        ''' </summary>
        Friend ReadOnly Property HasItemsSource As Boolean
            Get
                Return _itemsSource IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Source revision the current rows were last built or patched from, or -1 when no source
        ''' is linked. A snapshot failure still records the source's current revision.
        ''' </summary>
        Friend ReadOnly Property ItemsSourceRevision As Integer
            Get
                Return _sourceRevision
            End Get
        End Property

        ''' <summary>
        ''' A reference-equal source returns early, so setting the same source again neither
        ''' resubscribes nor rebuilds. Otherwise the old handler is removed before the new one is
        ''' added, and the rows are rebuilt at once. Passing Nothing detaches and clears all rows,
        ''' unlike ClearItemsSource, which keeps them.
        ''' </summary>
        Friend Function SetItemsSource(source As IMASItemsSource,
                                       Optional reason As String = "") As DRAVOLIOTreeGrid
            If ReferenceEquals(_itemsSource, source) Then Return Me

            DetachItemsSource()
            _itemsSource = source

            If _itemsSource IsNot Nothing Then
                AddHandler _itemsSource.Changed, AddressOf OnItemsSourceChanged
            End If

            ' Only a Nothing reason falls back to this default label; the optional parameter's
            ' empty default is passed through unchanged.
            RebuildRowsFromItemsSource(If(reason, "DRAVOLIOTreeGrid.SetItemsSource"))
            Return Me
        End Function

        ''' <summary>
        ''' Does nothing when no source is attached. Otherwise it detaches the source but keeps the
        ''' current rows, which become ordinary manual rows; only the revision and the stable key
        ''' set are reset.
        ''' </summary>
        Friend Function ClearItemsSource(Optional reason As String = "") As DRAVOLIOTreeGrid
            If _itemsSource Is Nothing Then Return Me

            DetachItemsSource()
            _sourceRevision = -1
            _sourceStableKeys.Clear()
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Returns only the keys in the current scroll window, not the whole projection.
        ''' </summary>
        Friend Function GetVisibleSourceKeys() As IReadOnlyList(Of String)
            Dim visible = BuildVisibleRows()
            Dim keys As New List(Of String)()
            If visible.Count = 0 Then Return New ReadOnlyCollection(Of String)(keys)

            Dim topIndex As Integer = Math.Max(0, Math.Min(_topRowIndex, visible.Count - 1))
            ' The window spans the viewport capacity, at least one row, starting from the clamped
            ' top. Example: 12 visible rows, top 8 and capacity 9 give indices 8 to 11.
            Dim lastIndex As Integer = Math.Min(visible.Count - 1, topIndex + Math.Max(1, _rowViewportCapacity) - 1)
            For i = topIndex To lastIndex
                keys.Add(visible(i).Row.Key)
            Next

            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        Private Sub OnItemsSourceChanged(sender As Object, e As DRAVOLIOItemsSourceChangedEventArgs)
            ' Ignores events whose sender is not the attached source, so a source that was swapped
            ' out cannot rebuild the rows.
            If Not ReferenceEquals(sender, _itemsSource) Then Exit Sub

            Dim reason As String = "DRAVOLIOTreeGrid.ItemsSourceChanged"
            ' The change's own reason replaces the default label only when it is non-empty.
            If e IsNot Nothing AndAlso Not e.Change Is Nothing AndAlso e.Change.Reason.Length > 0 Then
                reason = e.Change.Reason
            End If

            ' Null event args, or an incremental path returning False, lead to a full rebuild from
            ' a fresh snapshot.
            If e Is Nothing OrElse Not TryApplyIncrementalItemsSourceChange(e.Change, reason) Then
                RebuildRowsFromItemsSource(reason)
            End If
        End Sub

        ''' <summary>
        ''' Writes back through the source rather than the tree, so only a list-backed source
        ''' supports it. It builds a new source row from the current row's key, values, parent key
        ''' and expansion with only the label replaced, and returns the result of ReplaceAt. The
        ''' grid's own rows are not touched here.
        ''' </summary>
        Friend Function TryWriteSourceRowLabel(rowKey As String, label As String) As Boolean
            Dim source = TryCast(_itemsSource, DRAVOLIOListItemsSource)
            If source Is Nothing Then Return False

            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            ' A key the source no longer holds returns False.
            Dim index = source.IndexOfStableKey(row.Key)
            If index < 0 Then Return False

            Dim values As New List(Of String)(row.Values)
            Dim parentKey = If(row.Parent Is Nothing, String.Empty, row.Parent.Key)
            Return source.ReplaceAt(index,
                                    New DRAVOLIOTreeGridSourceRow(row.Key,
                                                             label,
                                                             values,
                                                             parentKey,
                                                             row.Expanded))
        End Function

        ''' <summary>
        ''' Same write-back path as the label, but for one cell. The column must exist in the grid.
        ''' The copied values list is padded with empty strings up to the column's position before
        ''' the normalized text is placed. Example: a row with one value written at column index 3
        ''' sends the values x, empty, empty, text.
        ''' </summary>
        Friend Function TryWriteSourceRowValue(rowKey As String, columnKey As String, value As String) As Boolean
            Dim source = TryCast(_itemsSource, DRAVOLIOListItemsSource)
            If source Is Nothing Then Return False

            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return False

            Dim columnIndex = FindColumnIndex(columnKey)
            If columnIndex < 0 Then Return False

            Dim index = source.IndexOfStableKey(row.Key)
            If index < 0 Then Return False

            Dim values As New List(Of String)(row.Values)
            EnsureValueCapacity(row, columnIndex + 1)
            While values.Count < columnIndex + 1
                values.Add(String.Empty)
            End While
            values(columnIndex) = DRAVOLIOTreeGridPolicy.NormalizeCellText(value)

            Dim parentKey = If(row.Parent Is Nothing, String.Empty, row.Parent.Key)
            Return source.ReplaceAt(index,
                                    New DRAVOLIOTreeGridSourceRow(row.Key,
                                                             row.Label,
                                                             values,
                                                             parentKey,
                                                             row.Expanded))
        End Function

        Friend ReadOnly Property HasIncrementalSourceUpdatePath As Boolean
            Get
                Return DRAVOLIOTreeGridPolicy.HasIncrementalSourceUpdatePath()
            End Get
        End Property

        ''' <summary>
        ''' Dispatches a change record to an incremental path. It returns False, which forces a full
        ''' rebuild, when there is no record or no source, while a rebuild is projecting, or for any
        ''' kind other than add, remove, replace or item-changed.
        ''' </summary>
        Private Function TryApplyIncrementalItemsSourceChange(change As DRAVOLIODataSourceChangeRecord,
                                                              reason As String) As Boolean
            If change Is Nothing OrElse _itemsSource Is Nothing Then Return False
            If _isProjectingSource Then Return False

            Select Case change.Kind
                Case DRAVOLIODataSourceChangeKind.Add
                    Return TryApplyIncrementalSourceAdd(change, reason)

                Case DRAVOLIODataSourceChangeKind.Remove
                    Return TryApplyIncrementalSourceRemove(change, reason)

                Case DRAVOLIODataSourceChangeKind.Replace,
                     DRAVOLIODataSourceChangeKind.ItemChanged
                    Return TryApplyIncrementalSourceReplace(change, reason)
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Adds one row for the item now at change.Index. It is refused when the item yields no
        ''' descriptor, an empty key, or a key already in the tree, so that the full rebuild can
        ''' apply its duplicate suffixing instead. Example: with no sort, an add at index 2 in a
        ''' source of 5 items is refused, because appending would place the row after items 3 and 4.
        ''' </summary>
        Private Function TryApplyIncrementalSourceAdd(change As DRAVOLIODataSourceChangeRecord,
                                                      reason As String) As Boolean
            Dim descriptor = CreateDescriptorFromCurrentSourceIndex(change.Index)
            If descriptor Is Nothing OrElse descriptor.Key.Length = 0 OrElse
               _rowLookup.ContainsKey(descriptor.Key) Then
                Return False
            End If
            ' Rows are appended, so an insert before the end keeps source order only when sorted.
            If Not HasActiveSort() AndAlso change.Index < _itemsSource.Count - 1 Then Return False

            ' As in the rebuild, a parent key that is empty, equals the row's own key or is not
            ' yet in the lookup makes the new row a root.
            Dim row As New TreeGridRowState(descriptor.Key,
                                            descriptor.Label,
                                            descriptor.Values,
                                            descriptor.Expanded)
            Dim parentRow As TreeGridRowState = Nothing
            If descriptor.ParentKey.Length > 0 AndAlso
               Not String.Equals(descriptor.ParentKey, descriptor.Key, StringComparison.OrdinalIgnoreCase) AndAlso
               _rowLookup.TryGetValue(descriptor.ParentKey, parentRow) AndAlso
               parentRow IsNot Nothing Then
                row.Parent = parentRow
                parentRow.Children.Add(row)
            Else
                _roots.Add(row)
            End If

            ' The lookup, the stable key set and the row count are updated together;
            ' RemoveRowSubtree undoes all three.
            _rowLookup.Add(row.Key, row)
            _sourceStableKeys.Add(row.Key)
            _rowCount += 1
            ' Re-sorting moves the appended row to its sort position, which is why a mid-list
            ' insert is accepted while a sort is active.
            ApplyActiveSortToTree()
            _sourceRevision = _itemsSource.Revision
            CompleteIncrementalSourceMutation(reason, True)
            Return True
        End Function

        ''' <summary>
        ''' Patches the label, values and expansion of an existing row in place. The row must exist
        ''' under the same key and the same parent; any other case is a structural change and is
        ''' left to the full rebuild.
        ''' </summary>
        Private Function TryApplyIncrementalSourceReplace(change As DRAVOLIODataSourceChangeRecord,
                                                          reason As String) As Boolean
            Dim descriptor = CreateDescriptorFromCurrentSourceIndex(change.Index)
            If descriptor Is Nothing Then Return False

            Dim row As TreeGridRowState = Nothing
            If Not _rowLookup.TryGetValue(descriptor.Key, row) OrElse row Is Nothing Then
                Return False
            End If
            ' A suffixed sibling key means the source holds duplicates; the row cannot be matched here.
            Dim duplicatePrefix = descriptor.Key
            ' The prefix is cut to 56 characters, exactly as ResolveUniqueSourceRowKey cuts it, so
            ' the probe matches the first suffixed key a rebuild would have produced. Example: two
            ' source items keyed task were rebuilt as task and task-2.
            If duplicatePrefix.Length > 56 Then duplicatePrefix = duplicatePrefix.Substring(0, 56)
            If _rowLookup.ContainsKey(duplicatePrefix & "-2") Then Return False

            Dim parentKey As String = If(row.Parent Is Nothing, String.Empty, row.Parent.Key)
            If Not String.Equals(parentKey, descriptor.ParentKey, StringComparison.OrdinalIgnoreCase) Then
                ' Bir row parent'ini degistiriyorsa bu hiyerarsi mutasyonudur. Bunu column/value update
                ' gibi davranmak irsi ilgi kaybina yol acabilir; guvenli fallback full rebuild olur.
                Return False
            End If

            ' Expansion is OR-ed, so a source update can open a row but never collapses one that
            ' is already expanded.
            row.Label = DRAVOLIOTreeGridPolicy.NormalizeRowLabel(descriptor.Label)
            row.Values.Clear()
            row.Values.AddRange(descriptor.Values)
            row.Expanded = descriptor.Expanded OrElse row.Expanded
            ' A changed label or value can move the row under an active sort.
            ApplyActiveSortToTree()
            _sourceRevision = _itemsSource.Revision
            CompleteIncrementalSourceMutation(reason, True)
            Return True
        End Function

        ''' <summary>
        ''' Removes the row named by the record's stable key together with its whole subtree.
        ''' </summary>
        Private Function TryApplyIncrementalSourceRemove(change As DRAVOLIODataSourceChangeRecord,
                                                         reason As String) As Boolean
            Dim rowKey = (If(change.StableKey, String.Empty)).Trim()
            If rowKey.Length = 0 Then Return False

            ' Normalized the same way the rebuild normalizes keys, with the 1-based index as the
            ' ordinal, clamped to at least 1 for a negative index.
            Dim normalizedKey = DRAVOLIOTreeGridPolicy.NormalizeKey(rowKey,
                                                               "row",
                                                               Math.Max(1, change.Index + 1))
            Dim row As TreeGridRowState = Nothing
            If Not _rowLookup.TryGetValue(normalizedKey, row) OrElse row Is Nothing Then
                Return False
            End If
            ' As in Replace, a suffixed sibling key means the removed item may not be this row.
            Dim duplicatePrefix = normalizedKey
            If duplicatePrefix.Length > 56 Then duplicatePrefix = duplicatePrefix.Substring(0, 56)
            If _rowLookup.ContainsKey(duplicatePrefix & "-2") Then Return False

            ' RemoveRowSubtree already clears the selection when it removes the selected row. This
            ' second check also clears it when the remembered key is missing from the lookup.
            Dim selectedBeforeRemove = _selectedRowKey
            RemoveRowSubtree(row)
            If String.Equals(_selectedRowKey, selectedBeforeRemove, StringComparison.OrdinalIgnoreCase) AndAlso
               _rowLookup.ContainsKey(_selectedRowKey) = False Then
                _selectedRowKey = String.Empty
            End If
            _sourceRevision = _itemsSource.Revision
            ' Passing False means the selection is not treated as preserved, so SelectedRowChanged
            ' is always raised after a removal.
            CompleteIncrementalSourceMutation(reason, False)
            Return True
        End Function

        ''' <summary>
        ''' Builds a descriptor from the live source item, because the incremental paths take no
        ''' snapshot. An out-of-range index returns Nothing. The item's own key takes precedence
        ''' over the source's stable key, and the 1-based index is the ordinal given to
        ''' normalization.
        ''' </summary>
        Private Function CreateDescriptorFromCurrentSourceIndex(index As Integer) As TreeGridSourceDescriptor
            If _itemsSource Is Nothing OrElse index < 0 OrElse index >= _itemsSource.Count Then Return Nothing

            Dim item = _itemsSource.GetItem(index)
            Dim rawStableKey = _itemsSource.GetStableKey(index)
            Dim sourceRow = DRAVOLIOTreeGridSourceRow.FromItem(rawStableKey, item)
            If sourceRow Is Nothing Then Return Nothing

            Dim rowKey = DRAVOLIOTreeGridPolicy.NormalizeKey(If(sourceRow.Key.Length > 0, sourceRow.Key, rawStableKey),
                                                        "row",
                                                        index + 1)
            ' Unlike the rebuild, the parent key is only normalized here; it is not remapped
            ' through duplicate-suffixed keys.
            Dim parentKey As String = String.Empty
            If sourceRow.ParentKey.Length > 0 Then
                parentKey = DRAVOLIOTreeGridPolicy.NormalizeKey(sourceRow.ParentKey,
                                                           "row",
                                                           index + 1)
            End If

            Return New TreeGridSourceDescriptor(rowKey,
                                                parentKey,
                                                sourceRow.Label,
                                                sourceRow.Values,
                                                sourceRow.Expanded)
        End Function

        ''' <summary>
        ''' Removes children first, from the last index down, so the recursive removals from
        ''' row.Children do not shift entries still to be visited. Each removed row is unlinked from
        ''' its parent or from the roots, dropped from the lookup and the stable keys, and cleared
        ''' from selection, hover and press state. The row count is then reduced, floored at zero.
        ''' </summary>
        Private Sub RemoveRowSubtree(row As TreeGridRowState)
            If row Is Nothing Then Exit Sub

            For index = row.Children.Count - 1 To 0 Step -1
                RemoveRowSubtree(row.Children(index))
            Next

            If row.Parent IsNot Nothing Then
                row.Parent.Children.Remove(row)
            Else
                _roots.Remove(row)
            End If

            _rowLookup.Remove(row.Key)
            _sourceStableKeys.Remove(row.Key)
            If String.Equals(_selectedRowKey, row.Key, StringComparison.OrdinalIgnoreCase) Then
                _selectedRowKey = String.Empty
            End If
            If String.Equals(_hoverRowKey, row.Key, StringComparison.OrdinalIgnoreCase) Then
                _hoverRowKey = String.Empty
            End If
            If String.Equals(_pressedRowKey, row.Key, StringComparison.OrdinalIgnoreCase) Then
                _pressedRowKey = String.Empty
            End If
            _rowCount = Math.Max(0, _rowCount - 1)
        End Sub

        ''' <summary>
        ''' Shared tail of the incremental paths. InvalidateTreeProjection must run before
        ''' NormalizeViewState, because NormalizeViewState reads BuildVisibleRows, which would
        ''' otherwise return the cache built for the old tree. The top row is then clamped to the
        ''' new maximum before layout and repaint are requested.
        ''' </summary>
        Private Sub CompleteIncrementalSourceMutation(reason As String,
                                                      preserveSelection As Boolean)
            NormalizeEditStateForRows()
            InvalidateTreeProjection(If(reason, "DRAVOLIOTreeGrid.IncrementalItemsSourceChange"))
            NormalizeViewState()
            _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.IncrementalItemsSourceChange")
            InvalidateVisual()
            RaiseTreeGridChangedSafe()

            ' SelectedRowChanged is raised when the caller does not claim the selection was
            ' preserved, or when the selected key has dropped out of the lookup.
            If Not preserveSelection OrElse
               (_selectedRowKey.Length > 0 AndAlso _rowLookup.ContainsKey(_selectedRowKey) = False) Then
                RaiseSelectedRowChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Full projection of the source. With no source, or when Snapshot throws or returns
        ''' Nothing, the tree is replaced with no rows. The exception is swallowed as diagnostic
        ''' only.
        ''' </summary>
        Private Sub RebuildRowsFromItemsSource(reason As String)
            If _itemsSource Is Nothing Then
                ReplaceRowsFromSource(New List(Of TreeGridSourceDescriptor)(),
                                      -1,
                                      reason)
                Exit Sub
            End If

            Dim snapshot As DRAVOLIOItemsSourceSnapshot
            Try
                snapshot = _itemsSource.Snapshot()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                           "DRAVOLIOTreeGrid.ItemsSourceSnapshot")
                snapshot = Nothing
            End Try

            If snapshot Is Nothing Then
                ReplaceRowsFromSource(New List(Of TreeGridSourceDescriptor)(),
                                      _itemsSource.Revision,
                                      reason)
                Exit Sub
            End If

            ' usedKeys drives duplicate suffixing. rawKeyMap stores the first normalized key seen
            ' for each raw key, stable key and normalized key, so parent references can be
            ' resolved afterwards.
            Dim descriptors As New List(Of TreeGridSourceDescriptor)()
            Dim usedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim rawKeyMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For index = 0 To snapshot.Items.Count - 1
                ' At most 100000 descriptors are built; later items are dropped.
                If descriptors.Count >= 100000 Then Exit For

                Dim item = snapshot.Items(index)
                If item Is Nothing Then Continue For

                Dim sourceRow = DRAVOLIOTreeGridSourceRow.FromItem(item.StableKey, item.Item)
                If sourceRow Is Nothing Then Continue For

                Dim rawKey = If(sourceRow.Key.Length > 0, sourceRow.Key, item.StableKey)
                ' The ordinal passed is the number of accepted descriptors plus one, not the
                ' source index, so skipped items are not counted.
                Dim normalizedKey = ResolveUniqueSourceRowKey(rawKey,
                                                              descriptors.Count + 1,
                                                              usedKeys)
                Dim normalizedParent As String = String.Empty
                If sourceRow.ParentKey.Length > 0 Then
                    normalizedParent = DRAVOLIOTreeGridPolicy.NormalizeKey(sourceRow.ParentKey,
                                                                      "row",
                                                                      descriptors.Count + 1)
                End If

                ' The first occurrence wins in rawKeyMap. Example: with two items keyed a, the key
                ' a maps to a and the second row becomes a-2, so a child whose parent is a
                ' attaches to the first row.
                If rawKey.Length > 0 AndAlso rawKeyMap.ContainsKey(rawKey) = False Then
                    rawKeyMap.Add(rawKey, normalizedKey)
                End If
                If item.StableKey.Length > 0 AndAlso rawKeyMap.ContainsKey(item.StableKey) = False Then
                    rawKeyMap.Add(item.StableKey, normalizedKey)
                End If
                If normalizedKey.Length > 0 AndAlso rawKeyMap.ContainsKey(normalizedKey) = False Then
                    rawKeyMap.Add(normalizedKey, normalizedKey)
                End If

                descriptors.Add(New TreeGridSourceDescriptor(normalizedKey,
                                                             normalizedParent,
                                                             sourceRow.Label,
                                                             sourceRow.Values,
                                                             sourceRow.Expanded))
            Next

            ' The second pass rewrites each parent key through the map. A parent key the map does
            ' not know is kept as it is, and ReplaceRowsFromSource then makes that row a root.
            If rawKeyMap.Count > 0 Then
                For index = 0 To descriptors.Count - 1
                    Dim descriptor = descriptors(index)
                    If descriptor.ParentKey.Length = 0 Then Continue For

                    Dim mappedParent As String = String.Empty
                    If rawKeyMap.TryGetValue(descriptor.ParentKey, mappedParent) Then
                        descriptors(index) = New TreeGridSourceDescriptor(descriptor.Key,
                                                                          mappedParent,
                                                                          descriptor.Label,
                                                                          descriptor.Values,
                                                                          descriptor.Expanded)
                    End If
                Next
            End If

            ReplaceRowsFromSource(descriptors, snapshot.Revision, reason)
        End Sub

        ''' <summary>
        ''' Replaces the whole tree from descriptors. The _isProjectingSource flag makes re-entrant
        ''' calls return at once, and Finally resets it even when a step throws.
        ''' </summary>
        Private Sub ReplaceRowsFromSource(descriptors As List(Of TreeGridSourceDescriptor),
                                          revision As Integer,
                                          reason As String)
            If _isProjectingSource Then Exit Sub

            _isProjectingSource = True
            Try
                Dim selectedKey = _selectedRowKey
                ' Expanded keys are captured before the lookup is cleared, so a rebuild keeps rows
                ' that were open. The descriptor's expansion and the remembered expansion are
                ' OR-ed.
                Dim expandedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each pair In _rowLookup
                    If pair.Value IsNot Nothing AndAlso pair.Value.Expanded Then
                        expandedKeys.Add(pair.Key)
                    End If
                Next

                _roots.Clear()
                _rowLookup.Clear()
                _sourceStableKeys.Clear()
                _rowCount = 0

                If descriptors IsNot Nothing Then
                    ' Pass one creates every row and fills the lookup, skipping keys already
                    ' added. Pass two links parents, so a child listed before its parent is still
                    ' attached.
                    For Each descriptor In descriptors
                        If descriptor Is Nothing OrElse _rowLookup.ContainsKey(descriptor.Key) Then Continue For

                        Dim expanded = descriptor.Expanded OrElse expandedKeys.Contains(descriptor.Key)
                        Dim row As New TreeGridRowState(descriptor.Key,
                                                        descriptor.Label,
                                                        descriptor.Values,
                                                        expanded)
                        _rowLookup.Add(row.Key, row)
                        _sourceStableKeys.Add(row.Key)
                        _rowCount += 1
                    Next

                    For Each descriptor In descriptors
                        If descriptor Is Nothing Then Continue For

                        Dim row As TreeGridRowState = Nothing
                        If _rowLookup.TryGetValue(descriptor.Key, row) = False OrElse row Is Nothing Then
                            Continue For
                        End If

                        Dim parentRow As TreeGridRowState = Nothing
                        ' A missing parent, or a parent key equal to the row's own key, makes the
                        ' row a root.
                        If descriptor.ParentKey.Length > 0 AndAlso
                           Not String.Equals(descriptor.ParentKey, descriptor.Key, StringComparison.OrdinalIgnoreCase) AndAlso
                           _rowLookup.TryGetValue(descriptor.ParentKey, parentRow) AndAlso
                           parentRow IsNot Nothing Then
                            row.Parent = parentRow
                            parentRow.Children.Add(row)
                        Else
                            _roots.Add(row)
                        End If
                    Next
                End If

                ApplyActiveSortToTree()
                _sourceRevision = revision

                ' The previous selection survives only if its key still exists. NormalizeViewState
                ' below can still move it to the first visible row when that row is hidden.
                If selectedKey.Length > 0 AndAlso _rowLookup.ContainsKey(selectedKey) Then
                    _selectedRowKey = selectedKey
                Else
                    _selectedRowKey = String.Empty
                End If

                NormalizeEditStateForRows()
                ' Hover and press refer to hit rects of the old rows, so both are reset.
                _hoverRowKey = String.Empty
                _pressedRowKey = String.Empty
                _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))

                InvalidateTreeProjection(If(reason, "DRAVOLIOTreeGrid.ReplaceRowsFromSource"))
                NormalizeViewState()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTreeGrid.ItemsSource")
                InvalidateVisual()
                RaiseTreeGridChangedSafe()

                ' Compares the selection captured on entry with the final one, ordinally, so a
                ' move made by NormalizeViewState is reported too.
                If Not String.Equals(selectedKey, _selectedRowKey, StringComparison.Ordinal) Then
                    RaiseSelectedRowChangedSafe()
                End If
            Finally
                _isProjectingSource = False
            End Try
        End Sub

        ''' <summary>
        ''' Returns a normalized key not yet in usedKeys and records it. A key already taken gets a
        ''' -N suffix on a prefix of at most 56 characters, counting from 2. Example: node given
        ''' three times yields node, node-2 and node-3. If every suffix below 100000 is taken, the
        ''' normalized fallback key for the ordinal is returned without being recorded.
        ''' </summary>
        Private Function ResolveUniqueSourceRowKey(rawKey As String,
                                                    index As Integer,
                                                    usedKeys As HashSet(Of String)) As String
            Dim normalized = DRAVOLIOTreeGridPolicy.NormalizeKey(rawKey, "row", index)
            ' A Nothing set turns off duplicate tracking.
            If usedKeys Is Nothing Then Return normalized
            If usedKeys.Contains(normalized) = False Then
                usedKeys.Add(normalized)
                Return normalized
            End If

            Dim duplicateIndex = 2
            Dim prefix = normalized
            If prefix.Length > 56 Then prefix = prefix.Substring(0, 56)
            Do While duplicateIndex < 100000
                Dim candidate = prefix & "-" & duplicateIndex.ToString(CultureInfo.InvariantCulture)
                If usedKeys.Contains(candidate) = False Then
                    usedKeys.Add(candidate)
                    Return candidate
                End If
                duplicateIndex += 1
            Loop

            Return DRAVOLIOTreeGridPolicy.NormalizeKey("row", "row", index)
        End Function

        Private Sub DetachItemsSource()
            ' The handler is removed before the reference is dropped, so the old source stops
            ' reaching OnItemsSourceChanged.
            If _itemsSource IsNot Nothing Then
                RemoveHandler _itemsSource.Changed, AddressOf OnItemsSourceChanged
            End If

            _itemsSource = Nothing
        End Sub

        ''' <summary>
        ''' Called at the start of manual row mutations. While a projection runs, the link is kept.
        ''' Otherwise the source is detached, so later source changes cannot overwrite the manually
        ''' changed rows.
        ''' </summary>
        Private Sub ClearItemsSourceLinkForManualMutation()
            If _isProjectingSource OrElse _itemsSource Is Nothing Then Exit Sub

            DetachItemsSource()
            _sourceRevision = -1
            _sourceStableKeys.Clear()
        End Sub

        Public ReadOnly Property HasRowFilter As Boolean
            Get
                Return _rowFilterText.Length > 0
            End Get
        End Property

        Public ReadOnly Property RowFilterText As String
            Get
                Return _rowFilterText
            End Get
        End Property

        Public ReadOnly Property IsSorted As Boolean
            Get
                Return _sortColumnKey.Length > 0 OrElse _sortByLabel
            End Get
        End Property

        Public ReadOnly Property SortColumnKey As String
            Get
                Return _sortColumnKey
            End Get
        End Property

        Public ReadOnly Property SortAscending As Boolean
            Get
                Return _sortAscending
            End Get
        End Property

        ''' <summary>
        ''' Normalizes the text and returns early when it equals the current filter. A new filter
        ''' resets scrolling to the top and rebuilds the projection. NormalizeViewState then moves
        ''' the selection to the first visible row if the filter hid it, and that move is reported
        ''' through SelectedRowChanged.
        ''' </summary>
        Public Function FilterRows(filterText As String) As DRAVOLIOTreeGrid
            Dim normalized = DRAVOLIOTreeGridPolicy.NormalizeFilterText(filterText)
            If String.Equals(_rowFilterText, normalized, StringComparison.Ordinal) Then Return Me

            Dim previousSelectedKey = _selectedRowKey
            _rowFilterText = normalized
            _topRowIndex = 0
            InvalidateTreeProjection("DRAVOLIOTreeGrid.FilterRows")
            NormalizeViewState()
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            If Not String.Equals(previousSelectedKey, _selectedRowKey, StringComparison.Ordinal) Then
                RaiseSelectedRowChangedSafe()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Unlike FilterRows, clearing keeps the top row index, which NormalizeViewState then
        ''' adjusts around the selected row.
        ''' </summary>
        Public Function ClearRowFilter() As DRAVOLIOTreeGrid
            If _rowFilterText.Length = 0 Then Return Me

            Dim previousSelectedKey = _selectedRowKey
            _rowFilterText = String.Empty
            InvalidateTreeProjection("DRAVOLIOTreeGrid.ClearRowFilter")
            NormalizeViewState()
            InvalidateVisual()
            RaiseTreeGridChangedSafe()
            If Not String.Equals(previousSelectedKey, _selectedRowKey, StringComparison.Ordinal) Then
                RaiseSelectedRowChangedSafe()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Always re-sorts and invalidates the projection, but raises TreeGridChanged only when the
        ''' sort mode or direction actually changed.
        ''' </summary>
        Public Function SortRowsByLabel(Optional ascending As Boolean = True) As DRAVOLIOTreeGrid
            Dim changed = Not _sortByLabel OrElse _sortColumnKey.Length > 0 OrElse _sortAscending <> ascending
            _sortByLabel = True
            _sortColumnKey = String.Empty
            _sortAscending = ascending
            ApplyActiveSortToTree()
            InvalidateTreeProjection("DRAVOLIOTreeGrid.SortRowsByLabel")
            NormalizeViewState()
            InvalidateVisual()
            If changed Then
                RaiseTreeGridChangedSafe()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' An unknown column returns False and leaves the current sort in place. The column's
        ''' stored key is saved, so the case of the key as passed does not matter.
        ''' </summary>
        Public Function SortRowsByColumn(columnKey As String,
                                         Optional ascending As Boolean = True) As Boolean
            Dim target = (If(columnKey, String.Empty)).Trim()
            Dim column = FindColumn(target)
            If column Is Nothing Then Return False

            Dim changed = _sortByLabel OrElse
                          Not String.Equals(_sortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase) OrElse
                          _sortAscending <> ascending
            _sortByLabel = False
            _sortColumnKey = column.Key
            _sortAscending = ascending
            ApplyActiveSortToTree()
            InvalidateTreeProjection("DRAVOLIOTreeGrid.SortRowsByColumn")
            NormalizeViewState()
            InvalidateVisual()
            If changed Then
                RaiseTreeGridChangedSafe()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sorting reorders the row lists in place, so source order comes back only by rebuilding
        ''' from an attached source. Without a source, the rows keep their last sorted order.
        ''' </summary>
        Public Function ClearRowSort() As DRAVOLIOTreeGrid
            If _sortColumnKey.Length = 0 AndAlso Not _sortByLabel Then Return Me

            _sortColumnKey = String.Empty
            _sortByLabel = False
            _sortAscending = True
            If _itemsSource IsNot Nothing Then
                RebuildRowsFromItemsSource("DRAVOLIOTreeGrid.ClearRowSort")
            Else
                InvalidateTreeProjection("DRAVOLIOTreeGrid.ClearRowSort")
                NormalizeViewState()
                InvalidateVisual()
                RaiseTreeGridChangedSafe()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Keys of the whole projection in display order, filtered and without collapsed subtrees.
        ''' GetVisibleSourceKeys, by contrast, returns only the scroll window.
        ''' </summary>
        Friend Function GetFilteredVisibleRowKeys() As IReadOnlyList(Of String)
            Dim visible = BuildVisibleRows()
            Dim keys As New List(Of String)()
            For Each item In visible
                If item IsNot Nothing AndAlso item.Row IsNot Nothing Then
                    keys.Add(item.Row.Key)
                End If
            Next

            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        Friend Function HasActiveSortFilterProjection() As Boolean
            Return DRAVOLIOTreeGridPolicy.HasSortFilterProjectionPath()
        End Function

        ''' <summary>
        ''' Sorts the roots and then each child list recursively, so siblings are ordered but rows
        ''' never move between parents.
        ''' </summary>
        Private Sub ApplyActiveSortToTree()
            If HasActiveSort() Then
                ApplyActiveSortToRows(_roots)
            End If
        End Sub

        Private Sub ApplyActiveSortToRows(rows As List(Of TreeGridRowState))
            If rows Is Nothing Then Exit Sub
            If rows.Count > 1 Then
                rows.Sort(AddressOf CompareRowsForActiveSort)
            End If
            For Each row In rows
                If row IsNot Nothing AndAlso row.Children.Count > 0 Then
                    ApplyActiveSortToRows(row.Children)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Null rows sort first when ascending. Text is compared with the current culture, ignoring
        ''' case. Equal text falls back to the key, compared ordinally and ignoring case, so the
        ''' order is deterministic. Descending negates the final result. Example: labels b and B
        ''' tie, so keys r1 and r2 put r1 first ascending and last descending.
        ''' </summary>
        Private Function CompareRowsForActiveSort(left As TreeGridRowState,
                                                  right As TreeGridRowState) As Integer
            If left Is Nothing AndAlso right Is Nothing Then Return 0
            If left Is Nothing Then Return If(_sortAscending, -1, 1)
            If right Is Nothing Then Return If(_sortAscending, 1, -1)

            Dim leftText = ResolveSortText(left)
            Dim rightText = ResolveSortText(right)
            Dim result = StringComparer.CurrentCultureIgnoreCase.Compare(leftText, rightText)
            If result = 0 Then result = StringComparer.OrdinalIgnoreCase.Compare(left.Key, right.Key)
            If Not _sortAscending Then result = -result
            Return result
        End Function

        ''' <summary>
        ''' Returns the label when sorting by label. Otherwise it returns the value at the sort
        ''' column's current index, or an empty string when the column is gone or the row has fewer
        ''' values, so such rows sort first ascending.
        ''' </summary>
        Private Function ResolveSortText(row As TreeGridRowState) As String
            If row Is Nothing Then Return String.Empty
            If _sortByLabel OrElse _sortColumnKey.Length = 0 Then Return row.Label

            Dim index = FindColumnIndex(_sortColumnKey)
            If index < 0 OrElse index >= row.Values.Count Then Return String.Empty
            Return row.Values(index)
        End Function

        ''' <summary>
        ''' Trimmed, case-insensitive position in _columns, or -1 for a blank or unknown key.
        ''' </summary>
        Private Function FindColumnIndex(columnKey As String) As Integer
            Dim target = (If(columnKey, String.Empty)).Trim()
            If target.Length = 0 Then Return -1
            For index = 0 To _columns.Count - 1
                If String.Equals(_columns(index).Key, target, StringComparison.OrdinalIgnoreCase) Then
                    Return index
                End If
            Next
            Return -1
        End Function

        Private Function HasActiveSort() As Boolean
            Return _sortByLabel OrElse _sortColumnKey.Length > 0
        End Function

        Private Function HasActiveRowFilterCore() As Boolean
            Return _rowFilterText.Length > 0
        End Function

        ''' <summary>
        ''' Appends the row and its descendants to the cache in pre-order with their depth, and
        ''' returns whether the row or any descendant matches. With a filter active, collapsed rows
        ''' are searched too. A row is removed again when neither it nor any descendant matches; by
        ''' then all its descendants have removed themselves, so it is the last entry. Example:
        ''' filter beta keeps root Alpha at depth 0 because its child Beta matches.
        ''' </summary>
        Private Function AppendVisibleRowIfAllowed(row As TreeGridRowState,
                                                   depth As Integer) As Boolean
            If row Is Nothing Then Return False

            Dim hasFilter = HasActiveRowFilterCore()
            Dim rowMatches = Not hasFilter OrElse RowMatchesFilter(row)
            Dim insertIndex = _visibleRowsCache.Count
            _visibleRowsCache.Add(New VisibleTreeGridRow(row, depth))

            Dim childMatched As Boolean = False
            If row.Children.Count > 0 AndAlso (row.Expanded OrElse hasFilter) Then
                For Each child In row.Children
                    If AppendVisibleRowIfAllowed(child, depth + 1) Then
                        childMatched = True
                    End If
                Next
            End If

            If hasFilter AndAlso Not rowMatches AndAlso Not childMatched Then
                _visibleRowsCache.RemoveAt(insertIndex)
                Return False
            End If

            Return rowMatches OrElse childMatched
        End Function

        ''' <summary>
        ''' A row matches when its key, its label or any of its values contains the filter text,
        ''' compared with the current culture and ignoring case.
        ''' </summary>
        Private Function RowMatchesFilter(row As TreeGridRowState) As Boolean
            If row Is Nothing Then Return False
            If _rowFilterText.Length = 0 Then Return True
            If ContainsFilter(row.Key) Then Return True
            If ContainsFilter(row.Label) Then Return True
            For Each value In row.Values
                If ContainsFilter(value) Then Return True
            Next
            Return False
        End Function

        Private Function ContainsFilter(value As String) As Boolean
            If _rowFilterText.Length = 0 Then Return True
            Return (If(value, String.Empty)).IndexOf(_rowFilterText,
                                                     StringComparison.CurrentCultureIgnoreCase) >= 0
        End Function

    End Class
End Namespace
