' Holds a grid's columns and rows and computes a visible projection from them: a list of source
' row indexes that pass the current filter plan, sorted by the sort column and grouped by the
' group column. Most mutations go through ScheduleChanged, which marks the projection dirty, bumps
' the summary revision, and raises Changed unless a DeferRefresh scope is open. Readers such as
' VisibleRowCount, GetVisibleRow and the index lookups call EnsureVisibleProjection, which
' rebuilds only when dirty and bumps the projection revision. Summary snapshots are requested with
' both revisions. Reference-identity sets stop the same row or column instance from being added
' twice.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Privarex.UI.RuntimeEnvironment

Namespace Components
''' <summary>
''' DRAVOLIODataView owns the in-memory collection model used by DRAVOLIODataGrid.
''' </summary>
Public NotInheritable Class DRAVOLIODataView
    ''' <summary>
    ''' Number of single-row AddRow calls made outside any DeferRefresh scope at which
    ''' HasAddRowStormDiagnostic turns True. Each such call raises Changed on its own.
    ''' </summary>
    Friend Const AddRowStormDiagnosticThreshold As Integer = 1024

    ''' <summary>
    ''' Compares by object identity only, so two distinct instances that their own Equals would call
    ''' equal are still tracked separately. The hash comes from RuntimeHelpers and ignores any
    ''' GetHashCode override on T.
    ''' </summary>
    Private NotInheritable Class ReferenceEqualityComparer(Of T As Class)
        Implements IEqualityComparer(Of T)

        ''' <summary>
        ''' One shared comparer per T. The private constructor keeps it the only instance.
        ''' </summary>
        Friend Shared ReadOnly Instance As New ReferenceEqualityComparer(Of T)()

        Private Sub New()
        End Sub

        Public Overloads Function Equals(ByVal left As T, ByVal right As T) As Boolean Implements IEqualityComparer(Of T).Equals
            Return Object.ReferenceEquals(left, right)
        End Function

        Public Overloads Function GetHashCode(ByVal value As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
            If value Is Nothing Then Return 0
            Return RuntimeHelpers.GetHashCode(value)
        End Function
    End Class

    ''' <summary>
    ''' Raised after a change when no DeferRefresh scope is open, or once when the outermost scope
    ''' closes with changes pending. It carries EventArgs.Empty, so listeners must re-read the view.
    ''' </summary>
    Public Event Changed As EventHandler

    ''' <summary>
    ''' Returned by DeferRefresh. Clearing _owner before calling CompleteDeferredRefresh makes a
    ''' second Dispose do nothing, so one scope can lower the depth only once.
    ''' </summary>
    Private NotInheritable Class DRAVOLIODataViewRefreshScope
        Implements IDisposable

        Private _owner As DRAVOLIODataView

        Friend Sub New(ByVal owner As DRAVOLIODataView)
            _owner = owner
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim owner = _owner
            If owner IsNot Nothing Then
                _owner = Nothing
                owner.CompleteDeferredRefresh()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Each call raises the nesting depth by one. Changes scheduled while the depth is above zero
    ''' collapse into a single Changed when the outermost scope is disposed. The result must be
    ''' disposed, for example with Using. Otherwise the depth never returns to zero and Changed is
    ''' never raised again.
    ''' </summary>
    Public Function DeferRefresh() As IDisposable
        _deferRefreshDepth += 1
        Return New DRAVOLIODataViewRefreshScope(Me)
    End Function

    ''' <summary>
    ''' The lists keep display-independent order. The two membership sets mirror them by reference
    ''' for quick duplicate checks, and every add and clear below updates both together.
    ''' </summary>
    Private ReadOnly _columns As New List(Of DRAVOLIODataGridColumn)()
    Private ReadOnly _rows As New List(Of DRAVOLIODataGridRow)()
    Private ReadOnly _columnMembership As New HashSet(Of DRAVOLIODataGridColumn)(ReferenceEqualityComparer(Of DRAVOLIODataGridColumn).Instance)
    Private ReadOnly _rowMembership As New HashSet(Of DRAVOLIODataGridRow)(ReferenceEqualityComparer(Of DRAVOLIODataGridRow).Instance)
    ''' <summary>
    ''' Indexes into _rows, in display order. They are valid only while _projectionDirty is False.
    ''' </summary>
    Private ReadOnly _visibleRowIndexes As New List(Of Integer)()
    ''' <summary>
    ''' Maps a row to its visible and source indexes. It is rebuilt at the end of every projection
    ''' rebuild.
    ''' </summary>
    Private ReadOnly _projectionIndex As New DRAVOLIODataViewProjectionIndex()
    Private ReadOnly _summaryCache As New DRAVOLIODataGridSummaryCache()
    Private ReadOnly _conversionDiagnostics As New DRAVOLIODataViewConversionDiagnostics()
    ''' <summary>
    ''' Read-only wrappers over _columns and _rows, created once in the constructor. They show later
    ''' changes to the lists.
    ''' </summary>
    Private ReadOnly _columnsView As IReadOnlyList(Of DRAVOLIODataGridColumn)
    Private ReadOnly _rowsView As IReadOnlyList(Of DRAVOLIODataGridRow)
    Private _runtimeEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp = DRAVOLIORuntimeEnvironmentStamp.Empty
    ''' <summary>
    ''' Culture passed to filter evaluation, sorting and grouping. Readers fall back to the
    ''' invariant snapshot when this is Nothing.
    ''' </summary>
    Private _cultureSnapshot As DRAVOLIODataViewCultureSnapshot
    Private _filterText As String = String.Empty
    Private _groupColumnKey As String = String.Empty
    Private _groupingSnapshot As DRAVOLIODataViewGroupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
    Private _filterPlan As DRAVOLIODataViewFilterPlan = DRAVOLIODataViewFilterPlan.Empty
    Private _sortColumnKey As String = String.Empty
    Private _sortDirection As DRAVOLIODataGridSortDirection = DRAVOLIODataGridSortDirection.None
    ''' <summary>
    ''' Starts True so the first read builds the projection.
    ''' </summary>
    Private _projectionDirty As Boolean = True
    ''' <summary>
    ''' Revision counters handed to the summary cache. They advance through NextRevision.
    ''' </summary>
    Private _projectionRevision As Long
    Private _summaryRevision As Long
    Private _summaryPreparationCount As Long
    Private _deferRefreshDepth As Integer
    Private _pendingChanged As Boolean
    ''' <summary>
    ''' While above zero, Changed events from rows and columns are ignored. This lets
    ''' TrySetCellValue report its own edit once.
    ''' </summary>
    Private _suppressItemNotifications As Integer
    Private _singleAddRowWithoutDeferCount As Integer
    Private _addRowStormDiagnosticRaised As Boolean

    ''' <summary>
    ''' Captures the current culture at construction. A later runtime stamp may replace it.
    ''' </summary>
    Public Sub New()
        _columnsView = _columns.AsReadOnly()
        _rowsView = _rows.AsReadOnly()
        _cultureSnapshot = DRAVOLIODataViewCultureSnapshot.CaptureCurrent()
    End Sub

    Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIODataGridColumn)
        Get
            Return _columnsView
        End Get
    End Property

    Public ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODataGridRow)
        Get
            Return _rowsView
        End Get
    End Property

    ''' <summary>
    ''' Reading this after a change triggers the lazy projection rebuild.
    ''' </summary>
    Public ReadOnly Property VisibleRowCount As Integer
        Get
            EnsureVisibleProjection()
            Return _visibleRowIndexes.Count
        End Get
    End Property

    Public ReadOnly Property FilterText As String
        Get
            Return _filterText
        End Get
    End Property

    Public ReadOnly Property SortColumnKey As String
        Get
            Return _sortColumnKey
        End Get
    End Property

    Public ReadOnly Property SortDirection As DRAVOLIODataGridSortDirection
        Get
            Return _sortDirection
        End Get
    End Property

    Friend ReadOnly Property RuntimeCultureKey As String
        Get
            ' Uses the invariant snapshot when none is set. CultureSnapshot below instead
            ' recaptures the current culture.
            Return If(_cultureSnapshot, DRAVOLIODataViewCultureSnapshot.Invariant).CultureKey
        End Get
    End Property

    Friend ReadOnly Property IsRuntimeRightToLeft As Boolean
        Get
            Return If(_cultureSnapshot, DRAVOLIODataViewCultureSnapshot.Invariant).IsRightToLeft
        End Get
    End Property

    Friend ReadOnly Property CultureSnapshot As DRAVOLIODataViewCultureSnapshot
        Get
            ' Lazily captures the current culture if the snapshot was ever cleared.
            If _cultureSnapshot Is Nothing Then
                _cultureSnapshot = DRAVOLIODataViewCultureSnapshot.CaptureCurrent()
            End If

            Return _cultureSnapshot
        End Get
    End Property

    ''' <summary>
    ''' A null stamp is treated as Empty. A differing stamp is always stored. The projection,
    ''' grouping and summary are invalidated, and True is returned, only when the culture snapshot
    ''' built from the stamp's culture name and right-to-left flag differs from the current one. No
    ''' Changed event is raised here; the next reader rebuilds. A stamp that differs yet yields an
    ''' equal culture snapshot is stored and returns False.
    ''' </summary>
    Friend Function ApplyRuntimeEnvironmentStamp(ByVal stamp As DRAVOLIORuntimeEnvironmentStamp) As Boolean
        Dim nextStamp = If(stamp, DRAVOLIORuntimeEnvironmentStamp.Empty)
        Dim previousStamp = If(_runtimeEnvironmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty)
        Dim nextCultureSnapshot = DRAVOLIODataViewCultureSnapshot.FromRuntimeCultureKey(nextStamp.CultureName, nextStamp.IsRightToLeft)
        Dim stampChanged = Not previousStamp.SameAs(nextStamp)
        Dim cultureChanged = Not If(_cultureSnapshot, DRAVOLIODataViewCultureSnapshot.Invariant).SameAs(nextCultureSnapshot)

        If stampChanged Then
            _runtimeEnvironmentStamp = nextStamp
        End If

        If Not cultureChanged Then
            Return False
        End If

        _cultureSnapshot = nextCultureSnapshot
        _projectionDirty = True
        ' Groups are built with the culture, so the old grouping is dropped along with the
        ' projection.
        _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
        InvalidateVisibleSummarySnapshot()
        Return True
    End Function

    Friend ReadOnly Property IsFilterActive As Boolean
        Get
            ' A null plan counts as no filter.
            Return _filterPlan IsNot Nothing AndAlso _filterPlan.IsActive
        End Get
    End Property

    Friend ReadOnly Property HasGeneralFilter As Boolean
        Get
            Return _filterPlan IsNot Nothing AndAlso _filterPlan.HasGeneralToken
        End Get
    End Property

    Friend Function HasActiveFilterForColumn(ByVal columnKey As String) As Boolean
        ' Without a plan, no column has a filter.
        If _filterPlan Is Nothing Then Return False
        Return _filterPlan.HasColumnToken(columnKey)
    End Function

    Friend ReadOnly Property IsGroupingActive As Boolean
        Get
            Return _groupColumnKey.Length > 0
        End Get
    End Property

    Friend ReadOnly Property SummaryPreparationCount As Long
        Get
            Return _summaryPreparationCount
        End Get
    End Property

    Friend ReadOnly Property HasAddRowStormDiagnostic As Boolean
        Get
            Return _addRowStormDiagnosticRaised
        End Get
    End Property

    Friend ReadOnly Property FilterConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.FilterConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SortConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SortConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SummaryConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SummaryConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property TotalConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.TotalConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property FilterNumericConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.FilterNumericConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property FilterDateConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.FilterDateConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property FilterBooleanConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.FilterBooleanConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SortNumericConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SortNumericConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SortDateConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SortDateConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SortBooleanConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SortBooleanConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SummaryNumericConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SummaryNumericConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SummaryDateConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SummaryDateConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SummaryBooleanConversionFailureCount As Long
        Get
            Return _conversionDiagnostics.SummaryBooleanConversionFailureCount
        End Get
    End Property

    Friend ReadOnly Property SingleAddRowWithoutDeferCount As Integer
        Get
            Return _singleAddRowWithoutDeferCount
        End Get
    End Property

    Friend ReadOnly Property GroupColumnKey As String
        Get
            Return _groupColumnKey
        End Get
    End Property

    Friend ReadOnly Property GroupingSnapshot As DRAVOLIODataViewGroupingSnapshot
        Get
            ' The grouping snapshot is produced by the projection rebuild, so a dirty projection
            ' is rebuilt before it is returned. The result is never Nothing.
            If _projectionDirty Then
                EnsureVisibleProjection()
            End If

            Return If(_groupingSnapshot, DRAVOLIODataViewGroupingSnapshot.Empty)
        End Get
    End Property

    Friend Function HasActiveGroupingForColumn(ByVal columnKey As String) As Boolean
        ' The key is normalized the same way as column keys before the case-insensitive
        ' comparison.
        Dim normalizedKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        Return _groupColumnKey.Length > 0 AndAlso
               String.Equals(_groupColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The key is made unique among the current columns before the column is built. The column's
    ''' Changed handler is hooked before it joins the lists. This marks the projection dirty and
    ''' schedules Changed.
    ''' </summary>
    Public Function AddColumn(ByVal key As String, ByVal headerText As String) As DRAVOLIODataGridColumn
        Dim column As New DRAVOLIODataGridColumn(CreateUniqueColumnKey(key), headerText)
        AttachColumn(column)
        _columns.Add(column)
        _columnMembership.Add(column)
        ScheduleChanged(True)
        Return column
    End Function

    ''' <summary>
    ''' Rejects Nothing and any instance already in this view, checked by reference. The column's
    ''' own key is overwritten with a unique resolved key. For example, if a column keyed Amount
    ''' already exists, the added column comes back keyed Amount2.
    ''' </summary>
    Public Function AddColumn(ByVal column As DRAVOLIODataGridColumn) As DRAVOLIODataGridColumn
        If column Is Nothing Then
            Throw New ArgumentNullException(NameOf(column))
        End If

        If _columnMembership.Contains(column) Then
            Throw New InvalidOperationException("The same DRAVOLIODataGridColumn instance cannot be added to a DRAVOLIODataView more than once.")
        End If

        column.SetResolvedKey(CreateUniqueColumnKey(column.Key))
        AttachColumn(column)
        _columns.Add(column)
        _columnMembership.Add(column)
        ScheduleChanged(True)
        Return column
    End Function

    Public Function AddRow(ByVal ParamArray values() As Object) As DRAVOLIODataGridRow
        ' Values are matched against the current columns, and a null array becomes empty. The row
        ' then goes through the single-row path, so it counts toward the storm diagnostic.
        Dim row = DRAVOLIODataGridRow.FromColumnValues(_columns, If(values, Array.Empty(Of Object)()))
        Return AddRow(row)
    End Function

    ''' <summary>
    ''' Outside a DeferRefresh scope, every call counts toward the storm diagnostic and raises
    ''' Changed immediately. Many rows are better added with AddRows or inside DeferRefresh.
    ''' </summary>
    Public Function AddRow(ByVal row As DRAVOLIODataGridRow) As DRAVOLIODataGridRow
        If row Is Nothing Then
            Throw New ArgumentNullException(NameOf(row))
        End If

        If _rowMembership.Contains(row) Then
            Throw New InvalidOperationException("The same DRAVOLIODataGridRow instance cannot be added to a DRAVOLIODataView more than once.")
        End If

        ' Only counts when no deferral is open. It runs before the row is attached, after the
        ' duplicate check.
        RecordSingleAddRowGatewayUse()
        AttachRow(row)
        _rows.Add(row)
        _rowMembership.Add(row)
        ScheduleChanged(True)
        Return row
    End Function

    ''' <summary>
    ''' Every row is validated before any is attached. A Nothing entry, a repeat within the batch,
    ''' or a row already in the view throws and leaves the view unchanged. An empty batch returns
    ''' without raising Changed. Otherwise the deferral folds the per-row ScheduleChanged calls into
    ''' one Changed. This path never counts toward the storm diagnostic.
    ''' </summary>
    Public Function AddRows(ByVal rows As IEnumerable(Of DRAVOLIODataGridRow)) As IReadOnlyList(Of DRAVOLIODataGridRow)
        Dim stagedRows = ValidateBulkRows(rows, allowExistingRows:=False)
        If stagedRows.Count = 0 Then Return stagedRows.AsReadOnly()

        Using DeferRefresh()
            For Each row In stagedRows
                AttachRow(row)
                _rows.Add(row)
                _rowMembership.Add(row)
                ScheduleChanged(True)
            Next
        End Using

        Return stagedRows.AsReadOnly()
    End Function

    ''' <summary>
    ''' Each value array becomes a row against the current columns, with Nothing treated as empty.
    ''' The whole batch is built first and then passed to the row overload for validation and
    ''' insertion.
    ''' </summary>
    Public Function AddRows(ByVal valueRows As IEnumerable(Of Object())) As IReadOnlyList(Of DRAVOLIODataGridRow)
        If valueRows Is Nothing Then
            Throw New ArgumentNullException(NameOf(valueRows))
        End If

        Dim stagedRows As New List(Of DRAVOLIODataGridRow)()
        For Each valueRow In valueRows
            stagedRows.Add(DRAVOLIODataGridRow.FromColumnValues(_columns, If(valueRow, Array.Empty(Of Object)())))
        Next

        Return AddRows(stagedRows)
    End Function

    ''' <summary>
    ''' Validation happens before anything is removed, so a bad batch leaves the current rows
    ''' intact. allowExistingRows lets rows already in the view be passed back. They are detached
    ''' with the others and then attached again, so a reused row is not subscribed twice. The storm
    ''' diagnostic is reset. All removals and additions inside the deferral produce at most one
    ''' Changed. An empty batch simply clears the rows.
    ''' </summary>
    Public Function ReplaceRows(ByVal rows As IEnumerable(Of DRAVOLIODataGridRow)) As DRAVOLIODataView
        Dim stagedRows = ValidateBulkRows(rows, allowExistingRows:=True)
        ResetAddRowStormDiagnostic()

        Using DeferRefresh()
            ' When there are no rows, the removal step is skipped and schedules nothing.
            If _rows.Count > 0 Then
                For Each row In _rows
                    DetachRow(row)
                Next
                _rows.Clear()
                _rowMembership.Clear()
                ScheduleChanged(True)
            End If

            For Each row In stagedRows
                AttachRow(row)
                _rows.Add(row)
                _rowMembership.Add(row)
                ScheduleChanged(True)
            Next
        End Using

        Return Me
    End Function

    Public Function ReplaceRows(ByVal valueRows As IEnumerable(Of Object())) As DRAVOLIODataView
        If valueRows Is Nothing Then
            Throw New ArgumentNullException(NameOf(valueRows))
        End If

        Dim stagedRows As New List(Of DRAVOLIODataGridRow)()
        For Each valueRow In valueRows
            stagedRows.Add(DRAVOLIODataGridRow.FromColumnValues(_columns, If(valueRow, Array.Empty(Of Object)())))
        Next

        Return ReplaceRows(stagedRows)
    End Function

    ''' <summary>
    ''' Resets the storm diagnostic even when there are no rows to clear. Handlers are removed
    ''' before the lists are cleared, so the old rows stop notifying this view.
    ''' </summary>
    Public Sub ClearRows()
        ResetAddRowStormDiagnostic()

        If _rows.Count = 0 Then Return

        For Each row In _rows
            DetachRow(row)
        Next

        _rows.Clear()
        _rowMembership.Clear()
        ScheduleChanged(True)
    End Sub

    ''' <summary>
    ''' Sort and grouping keys are reset because they name columns. The filter text and the rows are
    ''' left as they are.
    ''' </summary>
    Public Sub ClearColumns()
        If _columns.Count = 0 Then Return

        For Each column In _columns
            DetachColumn(column)
        Next

        _columns.Clear()
        _columnMembership.Clear()
        _sortColumnKey = String.Empty
        _sortDirection = DRAVOLIODataGridSortDirection.None
        _groupColumnKey = String.Empty
        _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
        ScheduleChanged(True)
    End Sub

    ''' <summary>
    ''' Forces an immediate rebuild even when nothing was dirty, and invalidates the summary.
    ''' Changed is then scheduled without further invalidation, so it is still deferred if a scope
    ''' is open.
    ''' </summary>
    Public Function Refresh() As DRAVOLIODataView
        _projectionDirty = True
        InvalidateVisibleSummarySnapshot()
        EnsureVisibleProjection()
        ScheduleChanged(False, False)
        Return Me
    End Function

    ''' <summary>
    ''' Out-of-range indexes return Nothing rather than throwing. The second check covers a stored
    ''' index that does not map into _rows.
    ''' </summary>
    Public Function GetVisibleRow(ByVal visibleIndex As Integer) As DRAVOLIODataGridRow
        EnsureVisibleProjection()

        If visibleIndex < 0 OrElse visibleIndex >= _visibleRowIndexes.Count Then
            Return Nothing
        End If

        Dim sourceIndex = _visibleRowIndexes(visibleIndex)
        If sourceIndex < 0 OrElse sourceIndex >= _rows.Count Then
            Return Nothing
        End If

        Return _rows(sourceIndex)
    End Function

    ''' <summary>
    ''' Returns -1 for an out-of-range visible index. Otherwise it returns the position of that row
    ''' in Rows.
    ''' </summary>
    Public Function GetSourceRowIndexForVisibleRow(ByVal visibleIndex As Integer) As Integer
        EnsureVisibleProjection()

        If visibleIndex < 0 OrElse visibleIndex >= _visibleRowIndexes.Count Then
            Return -1
        End If

        Return _visibleRowIndexes(visibleIndex)
    End Function

    ''' <summary>
    ''' Returns -1 for Nothing. Otherwise the projection index answers after any needed rebuild.
    ''' </summary>
    Friend Function GetVisibleIndexOfRow(ByVal row As DRAVOLIODataGridRow) As Integer
        If row Is Nothing Then
            Return -1
        End If

        EnsureVisibleProjection()
        Return _projectionIndex.GetVisibleIndex(row)
    End Function

    Friend Function GetSourceIndexOfRow(ByVal row As DRAVOLIODataGridRow) As Integer
        If row Is Nothing Then
            Return -1
        End If

        EnsureVisibleProjection()
        Return _projectionIndex.GetSourceIndex(row)
    End Function

    ''' <summary>
    ''' The projection is brought up to date first because the summary covers visible rows. Summary
    ''' conversion counters are reset only while the cache is dirty, so a call that finds the cache
    ''' clean keeps the existing counts. Every call advances SummaryPreparationCount. The cache
    ''' receives this view and both revisions.
    ''' </summary>
    Friend Function PrepareVisibleSummarySnapshot() As DRAVOLIODataGridSummarySnapshot
        EnsureVisibleProjection()
        If _summaryCache.IsDirty Then
            _conversionDiagnostics.ResetSummaryCounters()
        End If

        _summaryPreparationCount = NextRevision(_summaryPreparationCount)
        Return _summaryCache.PrepareSnapshot(Me, _projectionRevision, _summaryRevision)
    End Function

    Friend Function ReadVisibleSummarySnapshot() As DRAVOLIODataGridSummarySnapshot
        ' Does not rebuild the projection or touch any counters. It only passes the current
        ' revisions to the cache.
        Return _summaryCache.ReadSnapshot(_projectionRevision, _summaryRevision)
    End Function

    ''' <summary>
    ''' Nothing becomes empty and the text is trimmed. Text equal by ordinal comparison does nothing
    ''' and raises no event, but a change in letter case alone is re-parsed.
    ''' </summary>
    Public Sub SetFilterText(ByVal filterText As String)
        Dim normalizedFilterText = If(filterText, String.Empty).Trim()
        If String.Equals(_filterText, normalizedFilterText, StringComparison.Ordinal) Then Return

        _filterText = normalizedFilterText
        _filterPlan = DRAVOLIODataViewFilterParser.Parse(normalizedFilterText)
        ScheduleChanged(True)
    End Sub

    ''' <summary>
    ''' Returns False when the column is unknown, the value is blank, or the resulting text equals
    ''' the current text. Otherwise the filter text is rebuilt from the current plan, with this
    ''' column's tokens replaced by one new expression, and then re-parsed. For example, if the plan
    ''' holds a general token foo and a token for column Price, setting Price LessThan 10 gives foo
    ''' Price&lt;10.
    ''' </summary>
    Friend Function SetColumnMenuFilter(ByVal columnKey As String,
                                        ByVal operatorKind As DRAVOLIODataViewFilterOperator,
                                        ByVal valueText As String) As Boolean
        Dim resolvedKey = ResolveExistingColumnKey(columnKey)
        If resolvedKey.Length = 0 Then Return False

        Dim normalizedValueText = If(valueText, String.Empty).Trim()
        If normalizedValueText.Length = 0 Then Return False

        Dim nextFilterText = BuildFilterTextWithReplacement(resolvedKey,
                                                            CreateColumnFilterExpression(resolvedKey, operatorKind, normalizedValueText))
        If String.Equals(_filterText, nextFilterText, StringComparison.Ordinal) Then Return False

        _filterText = nextFilterText
        _filterPlan = DRAVOLIODataViewFilterParser.Parse(nextFilterText)
        ScheduleChanged(True)
        Return True
    End Function

    ''' <summary>
    ''' Returns False unless the column exists and the plan has a token for it. The other tokens are
    ''' written out again, so their quoting and spacing may differ from what was typed.
    ''' </summary>
    Friend Function ClearColumnMenuFilter(ByVal columnKey As String) As Boolean
        Dim resolvedKey = ResolveExistingColumnKey(columnKey)
        If resolvedKey.Length = 0 Then Return False
        If _filterPlan Is Nothing OrElse Not _filterPlan.HasColumnToken(resolvedKey) Then Return False

        Dim nextFilterText = BuildFilterTextWithReplacement(resolvedKey, String.Empty)
        If String.Equals(_filterText, nextFilterText, StringComparison.Ordinal) Then Return False

        _filterText = nextFilterText
        _filterPlan = DRAVOLIODataViewFilterParser.Parse(nextFilterText)
        ScheduleChanged(True)
        Return True
    End Function

    Friend Function ClearAllMenuFilters() As Boolean
        ' Whitespace-only text already counts as no filter, so it returns False.
        If String.IsNullOrWhiteSpace(_filterText) Then Return False

        _filterText = String.Empty
        _filterPlan = DRAVOLIODataViewFilterPlan.Empty
        ScheduleChanged(True)
        Return True
    End Function

    ''' <summary>
    ''' None always delegates to ClearSort, whatever the key. Unknown or non-sortable columns are
    ''' ignored silently. The same column, compared case-insensitively, with the same direction does
    ''' nothing.
    ''' </summary>
    Public Sub SortByColumn(ByVal columnKey As String,
                            ByVal direction As DRAVOLIODataGridSortDirection)
        Select Case direction
            Case DRAVOLIODataGridSortDirection.None
                ClearSort()

            Case Else
                Dim resolvedKey = ResolveExistingSortableColumnKey(columnKey)
                If resolvedKey.Length = 0 Then Return

                If String.Equals(_sortColumnKey, resolvedKey, StringComparison.OrdinalIgnoreCase) AndAlso
                   _sortDirection = direction Then
                    Return
                End If

                _sortColumnKey = resolvedKey
                _sortDirection = direction
                ScheduleChanged(True)
        End Select
    End Sub

    ''' <summary>
    ''' Returns False for an unknown column or the current group column. The change marks the
    ''' projection dirty but passes False for the summary, so the summary snapshot is not
    ''' invalidated here.
    ''' </summary>
    Friend Function SetColumnMenuGrouping(ByVal columnKey As String) As Boolean
        Dim resolvedKey = ResolveExistingColumnKey(columnKey)
        If resolvedKey.Length = 0 Then Return False
        If String.Equals(_groupColumnKey, resolvedKey, StringComparison.OrdinalIgnoreCase) Then Return False

        _groupColumnKey = resolvedKey
        _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
        ScheduleChanged(True, False)
        Return True
    End Function

    ''' <summary>
    ''' Like SetColumnMenuGrouping, this dirties the projection without invalidating the summary.
    ''' </summary>
    Friend Function ClearColumnMenuGrouping() As Boolean
        If _groupColumnKey.Length = 0 Then Return False

        _groupColumnKey = String.Empty
        _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
        ScheduleChanged(True, False)
        Return True
    End Function

    Public Sub ClearSort()
        ' Does nothing when no sort is set, so no event is raised.
        If _sortDirection = DRAVOLIODataGridSortDirection.None AndAlso _sortColumnKey.Length = 0 Then Return

        _sortColumnKey = String.Empty
        _sortDirection = DRAVOLIODataGridSortDirection.None
        ScheduleChanged(True)
    End Sub

    ''' <summary>
    ''' The row is found by visible index, which may trigger a rebuild first, and the column by its
    ''' position in Columns. Returns False for out-of-range indexes or a read-only column. It
    ''' returns True even when the value is unchanged and nothing is written. Row notifications are
    ''' suppressed during the write, so the edit schedules a single change. The projection is
    ''' dirtied only when filter, sort or grouping could be affected.
    ''' </summary>
    Friend Function TrySetCellValue(ByVal visibleRowIndex As Integer,
                                    ByVal columnIndex As Integer,
                                    ByVal value As Object) As Boolean
        Dim row = GetVisibleRow(visibleRowIndex)
        If row Is Nothing Then Return False
        If columnIndex < 0 OrElse columnIndex >= _columns.Count Then Return False

        Dim column = _columns(columnIndex)
        If column Is Nothing OrElse column.IsReadOnly Then Return False

        If Not Object.Equals(row.GetValue(column.Key), value) Then
            ' Finally guarantees the counter drops even if SetValue throws. Otherwise every later
            ' row and column event would be ignored.
            _suppressItemNotifications += 1
            Try
                row.SetValue(column.Key, value)
                row.MarkCellModified(column.Key)
            Finally
                _suppressItemNotifications -= 1
            End Try
            ScheduleChanged(DoesCellValueChangeAffectProjection(column))
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the sequence once into a list. It throws on Nothing, on Nothing entries, and on a
    ''' repeated instance within the batch, compared by reference. Unless allowExistingRows is set,
    ''' it also throws on rows already in the view. It changes no state, so a throw leaves the view
    ''' as it was.
    ''' </summary>
    Private Function ValidateBulkRows(ByVal rows As IEnumerable(Of DRAVOLIODataGridRow),
                                      ByVal allowExistingRows As Boolean) As List(Of DRAVOLIODataGridRow)
        If rows Is Nothing Then
            Throw New ArgumentNullException(NameOf(rows))
        End If

        Dim stagedRows As New List(Of DRAVOLIODataGridRow)()
        Dim stagedMembership As New HashSet(Of DRAVOLIODataGridRow)(ReferenceEqualityComparer(Of DRAVOLIODataGridRow).Instance)

        For Each row In rows
            If row Is Nothing Then
                Throw New ArgumentException("Bulk DRAVOLIODataView rows cannot contain Nothing entries.", NameOf(rows))
            End If

            If Not allowExistingRows AndAlso _rowMembership.Contains(row) Then
                Throw New InvalidOperationException("The same DRAVOLIODataGridRow instance cannot be added to a DRAVOLIODataView more than once.")
            End If

            If Not stagedMembership.Add(row) Then
                Throw New InvalidOperationException("Bulk DRAVOLIODataView rows cannot contain the same DRAVOLIODataGridRow instance more than once.")
            End If

            stagedRows.Add(row)
        Next

        Return stagedRows
    End Function

    ''' <summary>
    ''' Writes out every token of the current plan except the column-scoped tokens for the given
    ''' column, compared case-insensitively on the normalized key. It appends the trimmed
    ''' replacement if there is one and joins the parts with single spaces, dropping blanks. An
    ''' empty replacement therefore removes that column's filter.
    ''' </summary>
    Private Function BuildFilterTextWithReplacement(ByVal replaceColumnKey As String,
                                                    ByVal replacementToken As String) As String
        Dim parts As New List(Of String)()
        Dim normalizedReplaceKey = DRAVOLIODataGridColumn.NormalizeKey(replaceColumnKey)

        If _filterPlan IsNot Nothing Then
            For Each token In _filterPlan.Tokens
                If token Is Nothing Then Continue For
                If token.IsColumnScoped AndAlso
                   String.Equals(token.ColumnKey, normalizedReplaceKey, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                parts.Add(CreateFilterExpression(token))
            Next
        End If

        Dim normalizedReplacement = If(replacementToken, String.Empty).Trim()
        If normalizedReplacement.Length > 0 Then
            parts.Add(normalizedReplacement)
        End If

        Return String.Join(" ", parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
    End Function

    ''' <summary>
    ''' A general token becomes just its quoted value. A column token becomes key, operator and
    ''' value.
    ''' </summary>
    Private Shared Function CreateFilterExpression(ByVal token As DRAVOLIODataViewFilterToken) As String
        If token Is Nothing Then Return String.Empty

        If Not token.IsColumnScoped Then
            Return QuoteFilterValue(token.ValueText)
        End If

        Return CreateColumnFilterExpression(token.ColumnKey, token.OperatorKind, token.ValueText)
    End Function

    ''' <summary>
    ''' An empty key or value gives an empty string, which the join later drops. For example, key
    ''' Price with GreaterThanOrEqual and 10 gives Price&gt;=10.
    ''' </summary>
    Private Shared Function CreateColumnFilterExpression(ByVal columnKey As String,
                                                         ByVal operatorKind As DRAVOLIODataViewFilterOperator,
                                                         ByVal valueText As String) As String
        Dim normalizedColumnKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        If normalizedColumnKey.Length = 0 Then Return String.Empty

        Dim normalizedValueText = QuoteFilterValue(valueText)
        If normalizedValueText.Length = 0 Then Return String.Empty

        Return normalizedColumnKey & ResolveFilterOperatorText(operatorKind) & normalizedValueText
    End Function

    ''' <summary>
    ''' Any operator kind not listed here maps to a colon.
    ''' </summary>
    Private Shared Function ResolveFilterOperatorText(ByVal operatorKind As DRAVOLIODataViewFilterOperator) As String
        Select Case operatorKind
            Case DRAVOLIODataViewFilterOperator.Equals
                Return "="
            Case DRAVOLIODataViewFilterOperator.NotEquals
                Return "!="
            Case DRAVOLIODataViewFilterOperator.GreaterThan
                Return ">"
            Case DRAVOLIODataViewFilterOperator.GreaterThanOrEqual
                Return ">="
            Case DRAVOLIODataViewFilterOperator.LessThan
                Return "<"
            Case DRAVOLIODataViewFilterOperator.LessThanOrEqual
                Return "<="
            Case Else
                Return ":"
        End Select
    End Function

    ''' <summary>
    ''' The value is trimmed. Values containing whitespace or a double quote are wrapped in quotes
    ''' with any inner quotes removed: New York becomes "New York", and a"b becomes "ab". Other
    ''' values pass through unquoted.
    ''' </summary>
    Private Shared Function QuoteFilterValue(ByVal valueText As String) As String
        Dim normalizedValue = If(valueText, String.Empty).Trim()
        If normalizedValue.Length = 0 Then Return String.Empty

        Dim requiresQuotes = False
        For Each character In normalizedValue
            If Char.IsWhiteSpace(character) OrElse character = """"c Then
                requiresQuotes = True
                Exit For
            End If
        Next

        If Not requiresQuotes Then Return normalizedValue
        Return """" & normalizedValue.Replace("""", String.Empty) & """"
    End Function

    Private Sub EnsureVisibleProjection()
        ' Costs nothing when the projection is clean.
        If Not _projectionDirty Then Return
        RebuildVisibleProjection()
    End Sub

    ''' <summary>
    ''' Runs filter, then sort, then grouping, then indexing, in that order. Grouping and the
    ''' projection index must receive the already filtered and sorted list. Projection conversion
    ''' counters are reset at the start, so they describe only this pass. At the end the dirty flag
    ''' clears and the revision advances, so summary snapshots taken earlier carry an older
    ''' revision.
    ''' </summary>
    Private Sub RebuildVisibleProjection()
        _visibleRowIndexes.Clear()
        _conversionDiagnostics.ResetProjectionCounters()
        ' Capacity is grown to the row count, the largest possible number of visible rows.
        EnsureVisibleProjectionCapacity()

        ' The filter context is built only for an active plan. Without one, every non-null row is
        ' visible.
        Dim filterContext As DRAVOLIODataViewFilterEvaluationContext = Nothing
        If _filterPlan IsNot Nothing AndAlso
           _filterPlan.IsActive Then
            filterContext = DRAVOLIODataViewFilterEvaluationContext.Create(_columns)
        End If

        For index = 0 To _rows.Count - 1
            Dim row = _rows(index)
            If row Is Nothing Then Continue For
            If filterContext IsNot Nothing AndAlso
               Not DRAVOLIODataViewFilterEvaluator.Matches(row, filterContext, _filterPlan, _conversionDiagnostics, CultureSnapshot) Then
                Continue For
            End If

            _visibleRowIndexes.Add(index)
        Next

        ' Sorting needs both a direction and a key. A key naming a removed column skips sorting
        ' but stays stored.
        If _sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
           _sortColumnKey.Length > 0 Then
            Dim sortColumn = ResolveExistingColumn(_sortColumnKey)

            If sortColumn IsNot Nothing Then
                _visibleRowIndexes.Sort(New DRAVOLIODataViewVisibleRowIndexComparer(
                    _rows,
                    sortColumn,
                    _sortDirection,
                    _conversionDiagnostics,
                    CultureSnapshot))
            End If
        End If

        ' Grouping is rebuilt every pass. Unlike the sort key, a group key whose column is gone is
        ' cleared here.
        _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
        If _groupColumnKey.Length > 0 Then
            Dim groupColumn = ResolveExistingColumn(_groupColumnKey)

            If groupColumn Is Nothing Then
                _groupColumnKey = String.Empty
            Else
                _groupingSnapshot = DRAVOLIODataViewGroupingBuilder.ApplyGrouping(
                    _rows,
                    _columns,
                    _visibleRowIndexes,
                    groupColumn.Key,
                    CultureSnapshot)
            End If
        End If

        ' Built from the final order, so the visible indexes it returns match GetVisibleRow.
        _projectionIndex.Rebuild(_rows, _visibleRowIndexes)

        _projectionDirty = False
        _projectionRevision = NextRevision(_projectionRevision)
    End Sub

    ''' <summary>
    ''' A missing column is treated as affecting the projection.
    ''' </summary>
    Private Function DoesCellValueChangeAffectProjection(ByVal column As DRAVOLIODataGridColumn) As Boolean
        If column Is Nothing Then Return True
        Return DoesCellValueChangeAffectProjection(column.Key)
    End Function

    ''' <summary>
    ''' An edit requires a rebuild when the key is blank, when any filter is active (even one on
    ''' another column), when the column is the group column, or when it is the sort column with a
    ''' direction set. For example, with no filter and an ascending sort on Price, editing Name
    ''' returns False and the visible order is kept.
    ''' </summary>
    Private Function DoesCellValueChangeAffectProjection(ByVal columnKey As String) As Boolean
        Dim resolvedColumnKey = (If(columnKey, String.Empty)).Trim()
        If resolvedColumnKey.Length = 0 Then Return True

        Dim normalizedKey = DRAVOLIODataGridColumn.NormalizeKey(resolvedColumnKey)

        If IsFilterActive Then Return True

        If _groupColumnKey.Length > 0 AndAlso
           String.Equals(_groupColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If _sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
           String.Equals(_sortColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Only ever grows the capacity.
    ''' </summary>
    Private Sub EnsureVisibleProjectionCapacity()
        If _visibleRowIndexes.Capacity < _rows.Count Then
            _visibleRowIndexes.Capacity = _rows.Count
        End If
    End Sub

    ''' <summary>
    ''' The generic key Column, compared case-insensitively, is first numbered by position: with two
    ''' columns it becomes Column3. A numeric suffix starting at 2 is then appended to that key
    ''' until no existing column matches case-insensitively. If Amount and Amount2 exist, a new
    ''' Amount becomes Amount3. If Column3 already exists, the generic key becomes Column32.
    ''' </summary>
    Private Function CreateUniqueColumnKey(ByVal proposedKey As String) As String
        Dim resolvedKey = DRAVOLIODataGridColumn.NormalizeKey(proposedKey)

        If String.Equals(resolvedKey, "Column", StringComparison.OrdinalIgnoreCase) Then
            resolvedKey = "Column" & (_columns.Count + 1).ToString(CultureInfo.InvariantCulture)
        End If

        Dim candidateKey = resolvedKey
        Dim suffix = 2
        While _columns.Any(Function(column) column IsNot Nothing AndAlso
                                           String.Equals(column.Key, candidateKey, StringComparison.OrdinalIgnoreCase))
            candidateKey = resolvedKey & suffix.ToString(CultureInfo.InvariantCulture)
            suffix += 1
        End While

        Return candidateKey
    End Function

    ''' <summary>
    ''' Unknown keys give an empty string, which callers treat as rejection.
    ''' </summary>
    Private Function ResolveExistingColumnKey(ByVal columnKey As String) As String
        Dim column = ResolveExistingColumn(columnKey)
        If column Is Nothing Then Return String.Empty
        Return column.Key
    End Function

    ''' <summary>
    ''' Also gives an empty string when the column exists but cannot sort.
    ''' </summary>
    Private Function ResolveExistingSortableColumnKey(ByVal columnKey As String) As String
        Dim column = ResolveExistingColumn(columnKey)
        If column Is Nothing OrElse Not column.CanSort Then Return String.Empty
        Return column.Key
    End Function

    ''' <summary>
    ''' Returns the first column whose key matches the normalized key case-insensitively, or
    ''' Nothing.
    ''' </summary>
    Private Function ResolveExistingColumn(ByVal columnKey As String) As DRAVOLIODataGridColumn
        Dim resolvedKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        Return _columns.FirstOrDefault(Function(column) column IsNot Nothing AndAlso
                                                       String.Equals(column.Key, resolvedKey, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Attach and Detach pair one handler per membership. Clears call Detach before emptying the
    ''' lists.
    ''' </summary>
    Private Sub AttachColumn(ByVal column As DRAVOLIODataGridColumn)
        If column Is Nothing Then Return
        AddHandler column.Changed, AddressOf OnColumnChanged
    End Sub

    Private Sub DetachColumn(ByVal column As DRAVOLIODataGridColumn)
        If column Is Nothing Then Return
        RemoveHandler column.Changed, AddressOf OnColumnChanged
    End Sub

    Private Sub AttachRow(ByVal row As DRAVOLIODataGridRow)
        If row Is Nothing Then Return
        AddHandler row.Changed, AddressOf OnRowChanged
    End Sub

    Private Sub DetachRow(ByVal row As DRAVOLIODataGridRow)
        If row Is Nothing Then Return
        RemoveHandler row.Changed, AddressOf OnRowChanged
    End Sub

    ''' <summary>
    ''' Ignored while a cell edit is in progress. Null arguments count as affecting the summary but
    ''' not the projection. If the current sort column loses CanSort, the sort is cleared and the
    ''' projection forced dirty.
    ''' </summary>
    Private Sub OnColumnChanged(ByVal sender As Object,
                                ByVal e As DRAVOLIODataGridColumnChangedEventArgs)
        If _suppressItemNotifications > 0 Then Return

        Dim column = TryCast(sender, DRAVOLIODataGridColumn)
        Dim projectionChanged = e IsNot Nothing AndAlso e.AffectsProjection
        Dim summaryChanged = e Is Nothing OrElse e.AffectsSummary

        If column IsNot Nothing AndAlso
           Not column.CanSort AndAlso
           String.Equals(_sortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase) Then
            _sortColumnKey = String.Empty
            _sortDirection = DRAVOLIODataGridSortDirection.None
            projectionChanged = True
        End If

        ScheduleChanged(projectionChanged, summaryChanged)
    End Sub

    ''' <summary>
    ''' Ignored while a cell edit is in progress. Null arguments invalidate everything. Value
    ''' changes ask DoesCellValueChangeAffectProjection. A change to modified state alone schedules
    ''' Changed without invalidating anything. Any other change does nothing.
    ''' </summary>
    Private Sub OnRowChanged(ByVal sender As Object,
                             ByVal e As DRAVOLIODataGridRowChangedEventArgs)
        If _suppressItemNotifications > 0 Then Return

        If e Is Nothing Then
            ScheduleChanged(True)
            Return
        End If

        If e.AffectsValues Then
            ScheduleChanged(DoesCellValueChangeAffectProjection(e.ColumnKey))
            Return
        End If

        If e.AffectsModifiedState Then
            ScheduleChanged(False, False)
        End If
    End Sub

    ''' <summary>
    ''' These forward summary conversion failures to the diagnostics that back the Summary
    ''' conversion failure counts.
    ''' </summary>
    Friend Sub RecordSummaryNumericConversionFailure(ByVal value As Object)
        _conversionDiagnostics.RecordSummaryNumericFailure(value)
    End Sub

    Friend Sub RecordSummaryDateConversionFailure(ByVal value As Object)
        _conversionDiagnostics.RecordSummaryDateFailure(value)
    End Sub

    Friend Sub RecordSummaryBooleanConversionFailure(ByVal value As Object)
        _conversionDiagnostics.RecordSummaryBooleanFailure(value)
    End Sub

    ''' <summary>
    ''' The central change path. The dirty flag and summary revision are updated even while
    ''' deferred, so reads inside a scope still rebuild from fresh state. Only the event itself is
    ''' postponed, by marking it pending.
    ''' </summary>
    Private Sub ScheduleChanged(ByVal affectsProjection As Boolean,
                                Optional ByVal affectsSummary As Boolean = True)
        If affectsProjection Then
            _projectionDirty = True
        End If

        If affectsSummary Then
            InvalidateVisibleSummarySnapshot()
        End If

        If _deferRefreshDepth > 0 Then
            _pendingChanged = True
            Return
        End If

        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Counts only calls made while no deferral is open, and stops counting at Integer.MaxValue.
    ''' The 1024th such call sets the flag. Only ReplaceRows and ClearRows reset it.
    ''' </summary>
    Private Sub RecordSingleAddRowGatewayUse()
        If _deferRefreshDepth > 0 Then Return

        If _singleAddRowWithoutDeferCount < Integer.MaxValue Then
            _singleAddRowWithoutDeferCount += 1
        End If

        If _singleAddRowWithoutDeferCount >= AddRowStormDiagnosticThreshold Then
            _addRowStormDiagnosticRaised = True
        End If
    End Sub

    Private Sub ResetAddRowStormDiagnostic()
        _singleAddRowWithoutDeferCount = 0
        _addRowStormDiagnosticRaised = False
    End Sub

    ''' <summary>
    ''' Advancing the revision and clearing the cache together mark any earlier snapshot as out of
    ''' date.
    ''' </summary>
    Private Sub InvalidateVisibleSummarySnapshot()
        _summaryRevision = NextRevision(_summaryRevision)
        _summaryCache.Invalidate()
    End Sub

    Private Shared Function NextRevision(ByVal currentRevision As Long) As Long
        ' Wraps to 1, never 0, so a wrapped revision never equals the fields' starting value.
        If currentRevision >= Long.MaxValue Then Return 1

        Return currentRevision + 1L
    End Function

    ''' <summary>
    ''' Guards against the depth going below zero. Only the outermost scope raises the event, and
    ''' only if something was scheduled while deferred. The pending flag is cleared before the event
    ''' is raised.
    ''' </summary>
    Private Sub CompleteDeferredRefresh()
        If _deferRefreshDepth <= 0 Then Return

        _deferRefreshDepth -= 1
        If _deferRefreshDepth > 0 OrElse
           Not _pendingChanged Then
            Return
        End If

        _pendingChanged = False
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
