Option Strict On
Option Explicit On
Option Infer Off

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        ''' <summary>
        ''' Reports the window of rows starting at the current top, with capacity clamped to 1–7.
        ''' View state is not changed.
        ''' </summary>
        Friend Function CreateMasterItemWindowSnapshot(Optional requestedViewportCapacity As Integer = 0) As DRAVOLIOMasterDetailItemWindowSnapshot
            ' Zero or negative requests use the visible count cached by the last draw, so the
            ' window matches what the master pane last showed.
            Dim effectiveCapacity As Integer = ResolveDiagnosticMasterItemViewportCapacity(requestedViewportCapacity)
            ' A top index past the end is clamped to the last item. For example, top 1005 with
            ' 1000 items and capacity 7 gives a one-row window from 999 to 999.
            Dim totalCount As Integer = _items.Count
            ' An empty list gives an empty window from 0 to -1.
            Dim firstIndex As Integer = If(totalCount <= 0, 0, Math.Max(0, Math.Min(_topIndex, Math.Max(0, totalCount - 1))))
            ' For example, top 995, capacity 7 and 1000 items give rows 995–999.
            Dim lastIndex As Integer = If(totalCount <= 0, -1, Math.Min(totalCount - 1, firstIndex + effectiveCapacity - 1))
            ' Keys are copied in row order, so the first realized key belongs to the first window
            ' row.
            Dim realizedKeys As List(Of String) = New List(Of String)()
            If totalCount > 0 AndAlso lastIndex >= firstIndex Then
                For index As Integer = firstIndex To lastIndex
                    realizedKeys.Add(_items(index).Key)
                Next
            End If
            ' The realized count is taken from the key list, so it always equals the number of
            ' keys copied.
            Return New DRAVOLIOMasterDetailItemWindowSnapshot(1, firstIndex, lastIndex, effectiveCapacity, realizedKeys.Count, totalCount, SelectedItemKey, _masterDetailSourceRevision, realizedKeys)
        End Function

        Friend Function GetRealizedMasterItemKeys(Optional requestedViewportCapacity As Integer = 0) As IReadOnlyList(Of String)
            ' Builds a full window snapshot and returns only its key list.
            Return CreateMasterItemWindowSnapshot(requestedViewportCapacity).RealizedItemKeys
        End Function

        ''' <summary>
        ''' Overrides the last visible count with the given capacity until the next master pane draw
        ''' recomputes it.
        ''' </summary>
        Friend Function EnsureMasterItemVisible(itemKey As String, Optional requestedViewportCapacity As Integer = 0) As Boolean
            ' The key goes through the same normalization as stored keys. An unknown key returns
            ' False with the top index and visible count unchanged.
            Dim index As Integer = FindItemIndex(itemKey)
            If index < 0 Then Return False
            Dim effectiveCapacity As Integer = ResolveDiagnosticMasterItemViewportCapacity(requestedViewportCapacity)
            ' Uses the effective capacity rather than the cached count, so a caller can ask for a
            ' viewport size the last draw did not produce.
            _topIndex = DRAVOLIOMasterDetailViewPolicy.EnsureVisibleIndex(index, _topIndex, _items.Count, effectiveCapacity)
            ' Storing the capacity keeps paging, wheel limits and later scroll-into-view
            ' consistent with the top index just chosen.
            _lastVisibleCount = effectiveCapacity
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Zero or negative values are rejected. Others are clamped to 1–7 and indices renormalized
        ''' at once.
        ''' </summary>
        Friend Function SetDiagnosticMasterItemViewportCapacity(capacity As Integer) As Boolean
            ' A rejected value leaves the cached count and the indices untouched.
            If capacity <= 0 Then Return False
            ' For example, 12 becomes 7 and 3 stays 3.
            _lastVisibleCount = Math.Max(1, Math.Min(7, capacity))
            ' Renormalizing at once keeps the selected row inside the new window without waiting
            ' for a draw.
            NormalizeViewState()
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Changes the live view: it binds a 1000-row source and leaves it linked.
        ''' </summary>
        Friend Function HasBoundedMasterItemWindowForTests() As Boolean
            ' Each record gets six values followed by six field names. The checks below expect
            ' keys of the form "item-N", such as "item-0" and "item-500".
            Dim records As List(Of Object) = New List(Of Object)()
            For i As Integer = 0 To 999
                records.Add(DataBinding.DRAVOLIOMasterDetailSourceRecord.Create("Item " & i.ToString(System.Globalization.CultureInfo.InvariantCulture), "item-" & i.ToString(System.Globalization.CultureInfo.InvariantCulture), "Source row " & i.ToString(System.Globalization.CultureInfo.InvariantCulture), "Detail " & i.ToString(System.Globalization.CultureInfo.InvariantCulture), "Large master/detail proof body " & i.ToString(System.Globalization.CultureInfo.InvariantCulture), i.ToString(System.Globalization.CultureInfo.InvariantCulture), "title", "key", "subtitle", "detailTitle", "detail", "badge"))
            Next

            ' The probe key function gives the list source a stable key for each record, read from
            ' the record's "key" field.
            Dim source As DataBinding.DRAVOLIOListItemsSource = DataBinding.DRAVOLIOListItemsSource.FromEnumerable(records, AddressOf ResolveMasterDetailVirtualizationProbeKey)
            Dim definition As DataBinding.DRAVOLIOMasterDetailSourceDefinition = DataBinding.DRAVOLIOMasterDetailSourceDefinition.Create("key", "title", "subtitle", "detailTitle", "detail", "badge")
            ' Binding rebuilds the projection synchronously, so the checks below can read the item
            ' count straight away.
            SetMasterDetailSource(source, definition, NameOf(DRAVOLIOMasterDetailView) & ".ItemVirtualizationProof")
            If Not HasMasterDetailSource Then Return False
            ' 1000 rows stay under the 5000 projection cap, so every record must project.
            If ItemCount <> 1000 Then Return False
            If MasterDetailSourceRevision < 0 Then Return False
            ' Fixing the capacity at 7 makes the window checks independent of whether a draw has
            ' run.
            If Not SetDiagnosticMasterItemViewportCapacity(7) Then Return False

            Dim firstWindow As DRAVOLIOMasterDetailItemWindowSnapshot = CreateMasterItemWindowSnapshot()
            If firstWindow Is Nothing OrElse Not firstWindow.HasBoundedItemWindow OrElse Not firstWindow.CoversPartialList Then Return False
            If firstWindow.RealizedItemCount > 7 Then Return False
            If firstWindow.TotalItemCount <> 1000 Then Return False
            ' Projection selects the first item when no earlier key matches, so the first window
            ' is expected to start at item-0.
            If firstWindow.RealizedItemKeys.Count = 0 OrElse firstWindow.RealizedItemKeys(0) <> "item-0" Then Return False

            ' The window is read right after selecting, so it must already include the row
            ' selected by key.
            If Not SelectItem("item-500") Then Return False
            Dim selectedWindow As DRAVOLIOMasterDetailItemWindowSnapshot = CreateMasterItemWindowSnapshot()
            If selectedWindow Is Nothing OrElse Not selectedWindow.HasBoundedItemWindow OrElse Not selectedWindow.CoversPartialList Then Return False
            If Not ContainsKey(selectedWindow.RealizedItemKeys, "item-500") Then Return False
            If selectedWindow.SelectedItemKey <> "item-500" Then Return False

            ' This moves the top toward the end of the list and caches capacity 7 again.
            If Not EnsureMasterItemVisible("item-999") Then Return False
            Dim lastWindow As DRAVOLIOMasterDetailItemWindowSnapshot = CreateMasterItemWindowSnapshot()
            If lastWindow Is Nothing OrElse Not lastWindow.HasBoundedItemWindow OrElse Not lastWindow.CoversPartialList Then Return False
            If Not ContainsKey(lastWindow.RealizedItemKeys, "item-999") Then Return False
            If lastWindow.TotalItemCount <> 1000 Then Return False

            ' Replacing the items with the same records must keep the selection by key through
            ' projection.
            source.ReplaceItems(records, NameOf(DRAVOLIOMasterDetailView) & ".ItemVirtualizationReplace")
            ' The ReplaceItems call above raises the source's change event, and the handler
            ' rebuilds the projection before ItemCount is read. The next check expects the
            ' selection to survive by key.
            If ItemCount <> 1000 Then Return False
            If SelectedItemKey <> "item-500" Then Return False
            Dim replacedWindow As DRAVOLIOMasterDetailItemWindowSnapshot = CreateMasterItemWindowSnapshot()
            If replacedWindow Is Nothing OrElse Not replacedWindow.HasBoundedItemWindow OrElse replacedWindow.SourceRevision < 0 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Zero or negative requests use the last visible count. The result is always 1–7.
        ''' </summary>
        Private Function ResolveDiagnosticMasterItemViewportCapacity(requestedViewportCapacity As Integer) As Integer
            ' For example, a request of 0 with a cached count of 5 gives 5, and a request of 20
            ' gives 7. A cached count of 0 or less still yields 1.
            Dim requested As Integer = If(requestedViewportCapacity > 0, requestedViewportCapacity, _lastVisibleCount)
            Return Math.Max(1, Math.Min(7, requested))
        End Function

        Private Shared Function ContainsKey(keys As IReadOnlyList(Of String), key As String) As Boolean
            ' Comparison is ordinal, so "Item-1" does not match "item-1". A Nothing list never
            ' matches.
            If keys Is Nothing Then Return False
            For Each currentKey As String In keys
                If String.Equals(currentKey, key, StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' A non-record item, or a record without a "key" field, gives an empty string. Values are
        ''' converted with the invariant culture, so keys do not vary with the UI culture.
        ''' </summary>
        Private Shared Function ResolveMasterDetailVirtualizationProbeKey(item As Object) As String
            Dim record As DataBinding.DRAVOLIOMasterDetailSourceRecord = TryCast(item, DataBinding.DRAVOLIOMasterDetailSourceRecord)
            If record Is Nothing Then Return String.Empty
            Dim keyValue As Object = Nothing
            If record.TryGetField("key", keyValue) Then
                Return Convert.ToString(keyValue, System.Globalization.CultureInfo.InvariantCulture)
            End If
            Return String.Empty
        End Function

    End Class

End Namespace
