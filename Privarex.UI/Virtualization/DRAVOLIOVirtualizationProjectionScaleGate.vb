' Runs a fixed scale proof against the data view and tree layout components at 100,000 logical
' items and reports the outcome. EvaluateDefault runs the data view proof and then the tree proof.
' Each appends Error findings to one shared list and returns a small facts structure, and the
' facts and findings feed the projection-scale report. The data view proof filters, sorts and
' groups generated rows; the tree proof flattens 1,000 roots with 99 children each, first
' collapsed and then expanded. An exception from either proof becomes one Error finding, and any
' facts not yet produced stay at their all-zero Empty values.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports Privarex.UI.Components

Namespace Virtualization
    ''' <summary>
    ''' Not instantiable; all entry points are shared.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationProjectionScaleGate
        Friend Const RequiredLogicalItemCount As Integer = 100000
        Friend Const RequiredDataViewGroupCount As Integer = 10
        ''' <summary>
        ''' 1,000 roots times (1 root + 99 children) gives 100,000 tree nodes, matching the 100,000
        ''' data view rows when the tree is fully expanded.
        ''' </summary>
        Friend Const RequiredTreeRootCount As Integer = 1000
        Friend Const RequiredTreeChildrenPerRoot As Integer = 99

        Friend Const DataViewProjectionFailedCode As String = "DRAVOLIOVirtualizationProjectionScale.DataViewProjectionFailed"
        Friend Const TreeProjectionFailedCode As String = "DRAVOLIOVirtualizationProjectionScale.TreeProjectionFailed"
        Friend Const RenderWindowDependencyCode As String = "DRAVOLIOVirtualizationProjectionScale.RenderWindowDependency"
        Friend Const ExceptionCode As String = "DRAVOLIOVirtualizationProjectionScale.Exception"

        Private Sub New()
        End Sub

        Friend Shared Function EvaluateDefault() As DRAVOLIOVirtualizationProjectionScaleReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            Dim dataViewFacts As DataViewProjectionFacts = DataViewProjectionFacts.Empty
            Dim treeFacts As TreeProjectionFacts = TreeProjectionFacts.Empty
            ' Nothing in this method changes this value, so the report receives 0.
            Dim renderWindowDependencyCount As Integer = 0

            ' Both proofs share one Try block. If the data view proof throws, the tree proof does
            ' not run and tree facts stay Empty. If the tree proof throws, the data view facts
            ' already assigned are kept.
            Try
                dataViewFacts = RunDataViewProjectionScaleProof(findings)
                treeFacts = RunTreeExpandProjectionScaleProof(findings)
            Catch ex As Exception
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ExceptionCode,
                    "Projection-scale proof threw: " & ex.GetType().Name & " - " & ex.Message,
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End Try

            Return New DRAVOLIOVirtualizationProjectionScaleReport(
                RequiredLogicalItemCount,
                dataViewFacts.FilteredRowCount,
                dataViewFacts.SortedFirstId,
                dataViewFacts.SortedLastId,
                dataViewFacts.ProjectedRowCount,
                dataViewFacts.GroupCount,
                treeFacts.CollapsedVisibleCount,
                treeFacts.ExpandedVisibleCount,
                treeFacts.ExpandToggleCount,
                renderWindowDependencyCount,
                findings)
        End Function

        Private Shared Function RunDataViewProjectionScaleProof(findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As DataViewProjectionFacts
            Dim dataView As New DRAVOLIODataView()
            dataView.AddColumn("Id", "Id").ValueTypeCode = TypeCode.Int32
            dataView.AddColumn("GroupKey", "Group")
            dataView.AddColumn("Label", "Label")
            dataView.ReplaceRows(CreateDataViewValueRows())

            ' Source Ids descend from 100,000 to 1, so an ascending sort is a real reordering. If
            ' the filter keeps only Group03 rows (i mod 10 = 3), that leaves 10,000 rows whose Ids
            ' run from 7 (i = 99993) to 99997 (i = 3).
            dataView.SetFilterText("GroupKey=Group03")
            dataView.SortByColumn("Id", DRAVOLIODataGridSortDirection.Ascending)

            Dim filteredRowCount As Integer = dataView.VisibleRowCount
            Dim sortedFirstId As Integer = ResolveRowId(dataView.GetVisibleRow(0))
            ' Max keeps the index at 0 when nothing survives the filter; ResolveRowId then maps a
            ' missing row to Integer.MaxValue.
            Dim sortedLastId As Integer = ResolveRowId(dataView.GetVisibleRow(System.Math.Max(0, filteredRowCount - 1)))
            ' Bounded means at least one row survived and fewer than all 100,000 did, showing the
            ' filter actually narrowed the projection.
            If filteredRowCount <= 0 OrElse filteredRowCount >= RequiredLogicalItemCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    DataViewProjectionFailedCode,
                    "DRAVOLIODataView 100k filter proof did not produce a bounded filtered projection. FilteredRows=" &
                    filteredRowCount.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
            ' Only the two ends are compared, not each neighbour. An empty view gives MaxValue at
            ' both ends, so this check passes and the filter check above reports the failure.
            If sortedFirstId > sortedLastId Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    DataViewProjectionFailedCode,
                    "DRAVOLIODataView 100k sort proof did not preserve ascending typed source projection order.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Menu filters are cleared before grouping because the group check expects all 100,000
            ' source rows back, both in VisibleRowCount and in the grouping snapshot total.
            dataView.ClearAllMenuFilters()
            dataView.SetColumnMenuGrouping("GroupKey")
            Dim projectedRowCount As Integer = dataView.VisibleRowCount
            Dim groupingSnapshot As DRAVOLIODataViewGroupingSnapshot = dataView.GroupingSnapshot
            ' A missing grouping snapshot reads as zero groups and zero rows, which always trips
            ' the group check.
            Dim groupCount As Integer = If(groupingSnapshot IsNot Nothing, groupingSnapshot.GroupCount, 0)
            Dim projectedGroupedRowCount As Integer = If(groupingSnapshot IsNot Nothing, groupingSnapshot.TotalRowCount, 0)
            ' Generated rows cycle through ten keys, Group00 to Group09, so correct grouping gives
            ' 10 groups; fewer groups or a lost row fails here.
            If projectedRowCount < RequiredLogicalItemCount OrElse
                projectedGroupedRowCount < RequiredLogicalItemCount OrElse
                groupCount < RequiredDataViewGroupCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    DataViewProjectionFailedCode,
                    "DRAVOLIODataView 100k group proof did not retain all source rows in the grouped projection. ProjectedRows=" &
                    projectedRowCount.ToString(CultureInfo.InvariantCulture) &
                    "; GroupedTotal=" & projectedGroupedRowCount.ToString(CultureInfo.InvariantCulture) &
                    "; Groups=" & groupCount.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            Return New DataViewProjectionFacts(
                filteredRowCount,
                sortedFirstId,
                sortedLastId,
                projectedRowCount,
                groupCount)
        End Function

        Private Shared Function RunTreeExpandProjectionScaleProof(findings As IList(Of DRAVOLIOVirtualizationReadinessFinding)) As TreeProjectionFacts
            Dim roots As List(Of DRAVOLIOTreeNode) = CreateTreeRoots()
            Dim layoutEngine As New DRAVOLIOTreeLayoutEngine()

            ' Collapses every root explicitly before the first flatten, so the baseline does not
            ' depend on a node's initial IsExpanded state.
            For Each root As DRAVOLIOTreeNode In roots
                If root IsNot Nothing Then
                    root.IsExpanded = False
                End If
            Next

            ' Collapsed, the flattened list should hold only the 1,000 roots; expanded, it should
            ' hold the roots plus 99,000 children, 100,000 in all.
            Dim collapsedVisibleCount As Integer = layoutEngine.Flatten(roots).Count
            ' Counts roots actually toggled; CreateTreeRoots adds no null roots, so this reaches
            ' 1,000 for the list it builds.
            Dim expandedCount As Integer = 0
            For Each root As DRAVOLIOTreeNode In roots
                If root IsNot Nothing Then
                    root.IsExpanded = True
                    expandedCount += 1
                End If
            Next

            Dim expandedVisibleCount As Integer = layoutEngine.Flatten(roots).Count
            If collapsedVisibleCount <> RequiredTreeRootCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    TreeProjectionFailedCode,
                    "DRAVOLIOTreeView collapsed projection proof expected root-only visibility. Visible=" &
                    collapsedVisibleCount.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
            If expandedVisibleCount < RequiredLogicalItemCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    TreeProjectionFailedCode,
                    "DRAVOLIOTreeView expanded projection proof did not reach the required 100k visible-node projection. Visible=" &
                    expandedVisibleCount.ToString(CultureInfo.InvariantCulture),
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
            If expandedCount < RequiredTreeRootCount Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    TreeProjectionFailedCode,
                    "DRAVOLIOTreeView expanded projection proof did not toggle every root expansion.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            Return New TreeProjectionFacts(
                collapsedVisibleCount,
                expandedVisibleCount,
                expandedCount)
        End Function

        ''' <summary>
        ''' Rows come lazily from an iterator instead of a 100,000-element list built here; each
        ''' enumeration restarts the sequence from the first row.
        ''' </summary>
        Private Shared Function CreateDataViewValueRows() As IEnumerable(Of Object())
            Return New DataViewValueRows()
        End Function

        Private NotInheritable Class DataViewValueRows
            Implements IEnumerable(Of Object())

            Public Function GetEnumerator() As IEnumerator(Of Object()) Implements IEnumerable(Of Object()).GetEnumerator
                Return CreateRowsIterator().GetEnumerator()
            End Function

            ''' <summary>
            ''' The non-generic enumerator delegates to the generic one, so both walk the same
            ''' iterator.
            ''' </summary>
            Private Function GetNonGenericEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

            Private Iterator Function CreateRowsIterator() As IEnumerable(Of Object())
                For i As Integer = 0 To RequiredLogicalItemCount - 1
                    ' Example: i = 0 yields {100000, "Group00", "Item 0"} and i = 99999 yields {1,
                    ' "Group09", "Item 99999"}; Ids are unique and descending, and group keys
                    ' repeat every ten rows.
                    Yield New Object() {
                        RequiredLogicalItemCount - i,
                        "Group" & (i Mod RequiredDataViewGroupCount).ToString("00", CultureInfo.InvariantCulture),
                        "Item " & i.ToString(CultureInfo.InvariantCulture)}
                Next
            End Function
        End Class

        ''' <summary>
        ''' Builds 1,000 roots, each given 99 children named by root and child index, with list
        ''' capacity preset to the root count.
        ''' </summary>
        Private Shared Function CreateTreeRoots() As List(Of DRAVOLIOTreeNode)
            Dim roots As New List(Of DRAVOLIOTreeNode)(RequiredTreeRootCount)
            For rootIndex As Integer = 0 To RequiredTreeRootCount - 1
                Dim root As New DRAVOLIOTreeNode("Root " & rootIndex.ToString(CultureInfo.InvariantCulture))
                For childIndex As Integer = 0 To RequiredTreeChildrenPerRoot - 1
                    root.AddChild("Child " & rootIndex.ToString(CultureInfo.InvariantCulture) &
                        ":" & childIndex.ToString(CultureInfo.InvariantCulture))
                Next
                roots.Add(root)
            Next
            Return roots
        End Function

        ''' <summary>
        ''' Integer.MaxValue marks a missing row or Id so the caller can still compare ends.
        ''' Convert.ToInt32 throws for a non-numeric Id, and EvaluateDefault turns that into an
        ''' exception finding.
        ''' </summary>
        Private Shared Function ResolveRowId(row As DRAVOLIODataGridRow) As Integer
            If row Is Nothing Then
                Return Integer.MaxValue
            End If

            Dim idValue As Object = row.GetValue("Id")
            If idValue Is Nothing Then
                Return Integer.MaxValue
            End If

            Return Convert.ToInt32(idValue, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Carries the data view measurements out of the proof; Empty, all zeros, is what the
        ''' report receives when the proof never returns.
        ''' </summary>
        Private Structure DataViewProjectionFacts
            Friend ReadOnly FilteredRowCount As Integer
            Friend ReadOnly SortedFirstId As Integer
            Friend ReadOnly SortedLastId As Integer
            Friend ReadOnly ProjectedRowCount As Integer
            Friend ReadOnly GroupCount As Integer

            Friend Shared ReadOnly Empty As New DataViewProjectionFacts(0, 0, 0, 0, 0)

            Friend Sub New(
                filteredRowCount As Integer,
                sortedFirstId As Integer,
                sortedLastId As Integer,
                projectedRowCount As Integer,
                groupCount As Integer)
                Me.FilteredRowCount = filteredRowCount
                Me.SortedFirstId = sortedFirstId
                Me.SortedLastId = sortedLastId
                Me.ProjectedRowCount = projectedRowCount
                Me.GroupCount = groupCount
            End Sub
        End Structure

        ''' <summary>
        ''' Tree counterpart of DataViewProjectionFacts: collapsed and expanded flatten sizes plus
        ''' the number of roots toggled open.
        ''' </summary>
        Private Structure TreeProjectionFacts
            Friend ReadOnly CollapsedVisibleCount As Integer
            Friend ReadOnly ExpandedVisibleCount As Integer
            Friend ReadOnly ExpandToggleCount As Integer

            Friend Shared ReadOnly Empty As New TreeProjectionFacts(0, 0, 0)

            Friend Sub New(
                collapsedVisibleCount As Integer,
                expandedVisibleCount As Integer,
                expandToggleCount As Integer)
                Me.CollapsedVisibleCount = collapsedVisibleCount
                Me.ExpandedVisibleCount = expandedVisibleCount
                Me.ExpandToggleCount = expandToggleCount
            End Sub
        End Structure
    End Class
End Namespace
