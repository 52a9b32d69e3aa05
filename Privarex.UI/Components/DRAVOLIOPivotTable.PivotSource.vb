' Builds the table's rows, columns and aggregated cell values from an items source and a
' definition that names row, column and value fields, and keeps the source items behind each cell
' for drill-down. SetPivotSource subscribes to the source's Changed event and rebuilds. Each
' rebuild takes a snapshot, groups items by normalized row label and column header, aggregates
' them into buckets and passes the result to ReplacePivotProjection. ReplacePivotProjection swaps
' all shared row, column, value and index collections together and keeps the selection when its
' keys survive. Manual mutators call DetachPivotSourceIfManualMutation, which drops the source but
' keeps the current content; _isProjectingPivotSource blocks that detach, and any nested
' projection, while a replacement runs.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Components
Partial Public NotInheritable Class DRAVOLIOPivotTable
    Private _pivotItemsSource As Privarex.UI.DataBinding.IMASItemsSource
    Private _pivotSourceDefinition As Privarex.UI.DataBinding.DRAVOLIOPivotSourceDefinition
    ''' <summary>
    ''' -1 means no projected revision; ReplacePivotProjection stores the revision passed to it, and
    ''' ClearPivotSource and manual detaching reset it to -1.
    ''' </summary>
    Private _pivotSourceRevision As Integer = -1
    ''' <summary>
    ''' Re-entrancy guard set only for the duration of ReplacePivotProjection.
    ''' </summary>
    Private _isProjectingPivotSource As Boolean
    ''' <summary>
    ''' Keyed like _values by BuildCellKey; each list holds the source entries that fed that cell in
    ''' the last projection.
    ''' </summary>
    Private ReadOnly _pivotDrilldown As New Dictionary(Of String, List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry))(StringComparer.Ordinal)
    Friend ReadOnly Property HasPivotSource As Boolean
        Get
            ' Needs both a source and a valid definition, so a source attached with an invalid
            ' definition still reports False.
            Return _pivotItemsSource IsNot Nothing AndAlso _pivotSourceDefinition IsNot Nothing AndAlso _pivotSourceDefinition.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Provides a stable revision marker for pivot-source projection state.
    ''' </summary>
    Friend ReadOnly Property PivotSourceRevision As Integer
        Get
            Return _pivotSourceRevision
        End Get
    End Property

    ''' <summary>
    ''' Attaches a source-backed pivot projection without changing WinForms focus.
    ''' </summary>
    Friend Function SetPivotSource(source As Privarex.UI.DataBinding.IMASItemsSource,
                                   definition As Privarex.UI.DataBinding.DRAVOLIOPivotSourceDefinition,
                                   Optional reason As String = "") As DRAVOLIOPivotTable
        ' The same source and definition instances cause no re-subscription and no rebuild, which
        ' also avoids attaching the handler twice.
        If ReferenceEquals(_pivotItemsSource, source) AndAlso ReferenceEquals(_pivotSourceDefinition, definition) Then Return Me

        ' The old source's handler is removed before the new one is added; otherwise the previous
        ' source could still raise rebuilds.
        DetachPivotSource()
        _pivotItemsSource = source
        _pivotSourceDefinition = definition
        ' A Nothing source is accepted; the rebuild below then projects an empty table.
        If _pivotItemsSource IsNot Nothing Then AddHandler _pivotItemsSource.Changed, AddressOf OnPivotSourceChanged
        ' The fallback reason is used only when reason is Nothing; the default empty string is
        ' passed through as is.
        RebuildPivotFromSource(If(reason, "DRAVOLIOPivotTable.SetPivotSource"))
        Return Me
    End Function

    ''' <summary>
    ''' Detaches source-backed projection and keeps the last immutable table content.
    ''' Manual mutators call this automatically so stale sources cannot overwrite edits.
    ''' </summary>
    Friend Function ClearPivotSource(Optional reason As String = "") As DRAVOLIOPivotTable
        If _pivotItemsSource Is Nothing AndAlso _pivotSourceDefinition Is Nothing Then Return Me

        DetachPivotSource()
        ' Unlike SetPivotSource(Nothing, Nothing), which projects an empty table, this keeps the
        ' current rows, columns and values and drops only the source link, revision and drill-down
        ' lists.
        _pivotSourceRevision = -1
        _pivotDrilldown.Clear()
        InvalidateVisual()
        RaisePivotTableChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Returns the immutable source entries that contributed to one projected cell.
    ''' </summary>
    Friend Function GetCellDrilldown(rowKey As String, columnKey As String) As IReadOnlyList(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)
        Dim row = FindRow(rowKey)
        Dim column = FindColumn(columnKey)
        ' Unknown or blank keys give a new empty read-only list, never Nothing.
        If row Is Nothing OrElse column Is Nothing Then Return New ReadOnlyCollection(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)(New List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)())

        Dim entries As List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry) = Nothing
        ' The stored list is copied before wrapping, so the returned collection is detached from
        ' _pivotDrilldown.
        If _pivotDrilldown.TryGetValue(BuildCellKey(row.Key, column.Key), entries) AndAlso entries IsNot Nothing Then
            Return New ReadOnlyCollection(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)(New List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)(entries))
        End If

        Return New ReadOnlyCollection(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)(New List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)())
    End Function

    ''' <summary>
    ''' Returns source entries behind the currently selected pivot cell.
    ''' </summary>
    Friend Function GetSelectedCellDrilldown() As IReadOnlyList(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)
        ' With no selection both keys are empty, FindRow returns Nothing, and the result is an
        ' empty list.
        Return GetCellDrilldown(_selectedRowKey, _selectedColumnKey)
    End Function

    ''' <summary>
    ''' Projects the current keys, headers, cells, and grand total into an export DTO.
    ''' </summary>
    Friend Function CreatePivotExportSnapshot() As Privarex.UI.DataBinding.DRAVOLIOPivotExportSnapshot
        ' Totals must be current before _grandTotal is read at the end.
        EnsureSummaryCache()

        Dim rowKeys As New List(Of String)()
        Dim columnKeys As New List(Of String)()
        Dim cells As New List(Of Privarex.UI.DataBinding.DRAVOLIOPivotExportCell)()

        For Each row In _rows
            rowKeys.Add(row.Key)
        Next

        For Each column In _columns
            columnKeys.Add(column.Key)
        Next

        ' Every row/column pair is emitted in display order, including cells absent from _values,
        ' which export as 0; the list therefore has rows × columns entries.
        For Each row In _rows
            For Each column In _columns
                cells.Add(New Privarex.UI.DataBinding.DRAVOLIOPivotExportCell(row.Key, column.Key, GetCellValue(row.Key, column.Key)))
            Next
        Next

        Return New Privarex.UI.DataBinding.DRAVOLIOPivotExportSnapshot(rowKeys, columnKeys, cells, _grandTotal)
    End Function

    Private Sub OnPivotSourceChanged(sender As Object, e As Privarex.UI.DataBinding.DRAVOLIOItemsSourceChangedEventArgs)
        ' Events from any other sender, such as a previously attached source, are ignored.
        If ReferenceEquals(sender, _pivotItemsSource) Then
            Dim reason = "DRAVOLIOPivotTable.PivotSourceChanged"
            ' The change's own reason is used when it is non-empty.
            If e IsNot Nothing AndAlso e.Change IsNot Nothing AndAlso e.Change.Reason.Length > 0 Then reason = e.Change.Reason
            RebuildPivotFromSource(reason)
        End If
    End Sub

    Private Sub RebuildPivotFromSource(reason As String)
        ' A missing source or an invalid definition projects an empty table with revision -1
        ' instead of leaving stale content.
        If _pivotItemsSource Is Nothing OrElse _pivotSourceDefinition Is Nothing OrElse Not _pivotSourceDefinition.IsValid Then
            ReplacePivotProjection(New List(Of PivotRowState)(), New List(Of PivotColumnState)(), New Dictionary(Of String, Decimal)(StringComparer.Ordinal), New Dictionary(Of String, List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry))(StringComparer.Ordinal), -1, reason)
            Return
        End If

        Dim sourceSnapshot As Privarex.UI.DataBinding.DRAVOLIOItemsSourceSnapshot = Nothing
        ' A failing snapshot is logged and swallowed, and the null check below then handles it
        ' like a missing snapshot.
        Try
            sourceSnapshot = _pivotItemsSource.Snapshot()
        Catch exception As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(exception, "DRAVOLIOPivotTable.PivotSourceSnapshot", "RebuildPivotFromSource")
        End Try

        If sourceSnapshot Is Nothing Then
            ' Projects an empty table stamped with the source's current revision.
            ReplacePivotProjection(New List(Of PivotRowState)(), New List(Of PivotColumnState)(), New Dictionary(Of String, Decimal)(StringComparer.Ordinal), New Dictionary(Of String, List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry))(StringComparer.Ordinal), _pivotItemsSource.Revision, reason)
            Return
        End If

        Dim rows As New List(Of PivotRowState)()
        Dim columns As New List(Of PivotColumnState)()
        Dim rowLookup As New Dictionary(Of String, PivotRowState)(StringComparer.Ordinal)
        Dim columnLookup As New Dictionary(Of String, PivotColumnState)(StringComparer.Ordinal)
        ' Labels and headers are matched case-insensitively, so values that differ only in case
        ' fold into one row or column, while key dictionaries stay ordinal.
        Dim rowKeysByLabel As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim columnKeysByHeader As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim buckets As New Dictionary(Of String, PivotAggregateBucket)(StringComparer.Ordinal)
        Dim drilldown As New Dictionary(Of String, List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry))(StringComparer.Ordinal)

        For index = 0 To sourceSnapshot.Items.Count - 1
            Dim sourceItem = sourceSnapshot.Items(index)
            If sourceItem Is Nothing Then Continue For

            Dim rawRowValue As Object = Nothing
            Dim rawColumnValue As Object = Nothing
            ' Items missing either grouping field are skipped entirely and create no row, column
            ' or drill-down entry.
            If Not TryResolvePivotField(sourceItem.Item, _pivotSourceDefinition.RowField, rawRowValue) OrElse
               Not TryResolvePivotField(sourceItem.Item, _pivotSourceDefinition.ColumnField, rawColumnValue) Then
                Continue For
            End If

            ' Raw values become text using the current culture before normalization, so numbers
            ' and dates can group differently under another culture.
            Dim rowLabel = DRAVOLIOPivotTablePolicy.NormalizeRowLabel(Convert.ToString(rawRowValue, CultureInfo.CurrentCulture))
            Dim columnHeader = DRAVOLIOPivotTablePolicy.NormalizeColumnHeader(Convert.ToString(rawColumnValue, CultureInfo.CurrentCulture))
            If rowLabel.Length = 0 OrElse columnHeader.Length = 0 Then Continue For

            Dim rowKey As String = String.Empty
            If Not rowKeysByLabel.TryGetValue(rowLabel, rowKey) Then
                ' Once 1000 distinct rows exist, items with a new label are dropped, while items
                ' for existing rows still aggregate. A row created here stays even if this item is
                ' later skipped for its column or value, so a row can end up with no cells.
                If rows.Count >= 1000 Then Continue For
                ' ResolveUniqueKey is given the label, a prefix, the next 1-based position and the
                ' keys already taken, so separate labels are stored under separate keys in
                ' rowLookup.
                rowKey = DRAVOLIOPivotTablePolicy.ResolveUniqueKey(rowLabel, "row", rows.Count + 1, rowLookup.Keys)
                rowKeysByLabel(rowLabel) = rowKey
                Dim newRow As New PivotRowState(rowKey, rowLabel)
                rows.Add(newRow)
                rowLookup.Add(rowKey, newRow)
            End If

            Dim columnKey As String = String.Empty
            If Not columnKeysByHeader.TryGetValue(columnHeader, columnKey) Then
                ' Column cap of 100, applied the same way as the row cap.
                If columns.Count >= 100 Then Continue For
                columnKey = DRAVOLIOPivotTablePolicy.ResolveUniqueKey(columnHeader, "column", columns.Count + 1, columnLookup.Keys)
                columnKeysByHeader(columnHeader) = columnKey
                Dim newColumn As New PivotColumnState(columnKey, columnHeader)
                columns.Add(newColumn)
                columnLookup.Add(columnKey, newColumn)
            End If

            ' Count adds 1 per item and never reads the value field; the other kinds skip items
            ' whose value field is missing or cannot be coerced to Decimal.
            Dim numericValue = 1D
            If _pivotSourceDefinition.AggregateKind <> Privarex.UI.DataBinding.DRAVOLIOPivotAggregateKind.Count Then
                Dim rawValue As Object = Nothing
                If Not TryResolvePivotField(sourceItem.Item, _pivotSourceDefinition.ValueField, rawValue) OrElse Not DRAVOLIOPivotTablePolicy.TryCoerceDecimal(rawValue, numericValue) Then Continue For
            End If

            Dim cellKey = BuildCellKey(rowKey, columnKey)
            Dim bucket As PivotAggregateBucket = Nothing
            If Not buckets.TryGetValue(cellKey, bucket) Then
                bucket = New PivotAggregateBucket()
                buckets.Add(cellKey, bucket)
            End If
            bucket.Add(numericValue)

            Dim entries As List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry) = Nothing
            If Not drilldown.TryGetValue(cellKey, entries) Then
                entries = New List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)()
                drilldown.Add(cellKey, entries)
            End If
            ' Drill-down records the item's stable key, the item itself, its cell keys and the
            ' value used (1 for Count), in snapshot order.
            entries.Add(New Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry(sourceItem.StableKey, sourceItem.Item, rowKey, columnKey, numericValue))
        Next

        ' Buckets are resolved only after all items are read, because Average, Minimum and Maximum
        ' need the full set. Example: Average over 4 and 6 gives 5.
        Dim values As New Dictionary(Of String, Decimal)(StringComparer.Ordinal)
        For Each pair In buckets
            values(pair.Key) = pair.Value.Resolve(_pivotSourceDefinition.AggregateKind)
        Next

        ReplacePivotProjection(rows, columns, values, drilldown, sourceSnapshot.Revision, reason)
    End Sub

    Private Sub ReplacePivotProjection(rows As List(Of PivotRowState), columns As List(Of PivotColumnState), values As Dictionary(Of String, Decimal), drilldown As Dictionary(Of String, List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)), revision As Integer, reason As String)
        ' A projection requested while another is running is dropped, not queued.
        If _isProjectingPivotSource Then Return

        _isProjectingPivotSource = True
        Try
            ' Selection is captured before the clears so it can be restored if both keys survive
            ' the rebuild.
            Dim selectedRowKey = _selectedRowKey
            Dim selectedColumnKey = _selectedColumnKey

            ' All lookup, index, value, total and drill-down collections are cleared together, so
            ' none of them can refer to rows or columns from the previous projection.
            _rows.Clear()
            _columns.Clear()
            _rowLookup.Clear()
            _columnLookup.Clear()
            _rowIndexByKey.Clear()
            _columnIndexByKey.Clear()
            _values.Clear()
            _rowTotals.Clear()
            _columnTotals.Clear()
            _pivotDrilldown.Clear()

            If rows IsNot Nothing Then
                For Each row In rows
                    ' A duplicate key keeps its first occurrence; _rowIndexByKey records the
                    ' position in _rows, which the viewport and selection code uses.
                    If row Is Nothing OrElse _rowLookup.ContainsKey(row.Key) Then Continue For
                    _rowIndexByKey(row.Key) = _rows.Count
                    _rows.Add(row)
                    _rowLookup.Add(row.Key, row)
                    ' Totals are seeded with zero; the real totals are computed by
                    ' EnsureSummaryCache after the invalidation below.
                    _rowTotals(row.Key) = 0D
                Next
            End If

            If columns IsNot Nothing Then
                For Each column In columns
                    If column Is Nothing OrElse _columnLookup.ContainsKey(column.Key) Then Continue For
                    _columnIndexByKey(column.Key) = _columns.Count
                    _columns.Add(column)
                    _columnLookup.Add(column.Key, column)
                    _columnTotals(column.Key) = 0D
                Next
            End If

            If values IsNot Nothing Then
                For Each pair In values
                    ' Zero results are not stored, matching SetCellValue; GetCellValue reports 0
                    ' for absent keys anyway.
                    If pair.Value <> 0D Then _values(pair.Key) = pair.Value
                Next
            End If

            If drilldown IsNot Nothing Then
                For Each pair In drilldown
                    ' Each list is copied so the table does not share list instances with the
                    ' caller's dictionary.
                    _pivotDrilldown(pair.Key) = New List(Of Privarex.UI.DataBinding.DRAVOLIOPivotDrilldownEntry)(pair.Value)
                Next
            End If

            _pivotSourceRevision = revision
            InvalidateSummaryCache(If(reason, "DRAVOLIOPivotTable.ReplacePivotProjection"))

            ' The previous selection is restored only when both keys still exist; otherwise it is
            ' cleared, and NormalizeViewState below may then pick a new cell.
            If selectedRowKey.Length > 0 AndAlso selectedColumnKey.Length > 0 AndAlso
               _rowLookup.ContainsKey(selectedRowKey) AndAlso _columnLookup.ContainsKey(selectedColumnKey) Then
                _selectedRowKey = selectedRowKey
                _selectedColumnKey = selectedColumnKey
            Else
                _selectedRowKey = String.Empty
                _selectedColumnKey = String.Empty
            End If

            ' Hover and press keys are dropped because they may name cells that no longer exist.
            _hoverRowKey = String.Empty
            _hoverColumnKey = String.Empty
            _pressedRowKey = String.Empty
            _pressedColumnKey = String.Empty
            ' When the table is non-empty and nothing is selected, this silently selects the first
            ' cell, which is why the comparison below uses the captured keys.
            NormalizeViewState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.PivotSource")
            InvalidateVisual()
            RaisePivotTableChangedSafe()

            ' Raised after PivotTableChanged, and only when the final selection differs from the
            ' one before the rebuild.
            If Not String.Equals(selectedRowKey, _selectedRowKey, StringComparison.Ordinal) OrElse
               Not String.Equals(selectedColumnKey, _selectedColumnKey, StringComparison.Ordinal) Then
                RaiseSelectedCellChangedSafe()
            End If
        Finally
            ' Runs even if a step throws, so the guard cannot stay set and block later
            ' projections.
            _isProjectingPivotSource = False
        End Try
    End Sub

    Private Sub DetachPivotSourceIfManualMutation(reason As String)
        ' Does nothing during a projection or when no source is attached. Otherwise a manual edit
        ' cuts the source link, so the source's next Changed event cannot overwrite the edit.
        If _isProjectingPivotSource OrElse (_pivotItemsSource Is Nothing AndAlso _pivotSourceDefinition Is Nothing) Then Return

        DetachPivotSource()
        _pivotSourceRevision = -1
        _pivotDrilldown.Clear()
    End Sub

    Private Sub DetachPivotSource()
        If _pivotItemsSource IsNot Nothing Then
            Try
                ' A failure to remove the handler is logged and swallowed so the fields below are
                ' still cleared.
                RemoveHandler _pivotItemsSource.Changed, AddressOf OnPivotSourceChanged
            Catch exception As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(exception, "DRAVOLIOPivotTable.DetachPivotSource", "DetachPivotSource")
            End Try
        End If
        _pivotItemsSource = Nothing
        _pivotSourceDefinition = Nothing
    End Sub

    ''' <summary>
    ''' Looks up the field in a fixed order: the record type's TryGetField, a generic string-keyed
    ''' dictionary, a non-generic dictionary, a public instance property matched case-insensitively,
    ''' and finally a public instance field. The first match wins even when its value is Nothing.
    ''' </summary>
    Private Shared Function TryResolvePivotField(item As Object, fieldName As String, ByRef value As Object) As Boolean
        value = Nothing
        ' The field name is trimmed; a Nothing item or a blank name returns False.
        Dim safeFieldName = If(fieldName, String.Empty).Trim()
        If item Is Nothing OrElse safeFieldName.Length = 0 Then Return False

        Dim record = TryCast(item, Privarex.UI.DataBinding.DRAVOLIOPivotSourceRecord)
        If record IsNot Nothing AndAlso record.TryGetField(safeFieldName, value) Then Return True

        Dim dictionary = TryCast(item, IDictionary(Of String, Object))
        ' Generic dictionary lookup uses that dictionary's own comparer, so case sensitivity
        ' depends on the instance passed in.
        If dictionary IsNot Nothing AndAlso dictionary.TryGetValue(safeFieldName, value) Then Return True

        Dim nonGeneric = TryCast(item, IDictionary)
        If nonGeneric IsNot Nothing AndAlso nonGeneric.Contains(safeFieldName) Then
            value = nonGeneric(safeFieldName)
            Return True
        End If

        Dim flags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public
        Dim itemType = item.GetType()
        Dim propertyInfo = itemType.GetProperty(safeFieldName, flags)
        ' Indexed properties are skipped because reading them needs arguments.
        If propertyInfo IsNot Nothing AndAlso propertyInfo.GetIndexParameters().Length = 0 Then
            value = propertyInfo.GetValue(item, Nothing)
            Return True
        End If

        Dim fieldInfo = itemType.GetField(safeFieldName, flags)
        If fieldInfo IsNot Nothing Then
            value = fieldInfo.GetValue(item)
            Return True
        End If
        Return False
    End Function
End Class
End Namespace
