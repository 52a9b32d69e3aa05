' Holds the measured counts from a projection scale run and turns them into readiness verdicts.
' The constructor clamps every count to zero or above, keeps the two sorted ids as given, and
' copies the non-null findings into a read-only list. Two scale properties each test a fixed set
' of thresholds, and both require that nothing depends on the render window. IsReady combines them
' with the absence of findings, and because every value is fixed at construction, each property
' only reads stored state.
Namespace Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationProjectionScaleReport
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        ''' <summary>
        ''' Negative counts become 0, so a group count of -5 is stored as 0 and fails the
        ''' at-least-10 group check. The sorted first and last ids are stored unchanged, since only
        ''' their order relative to each other is tested.
        ''' </summary>
        Friend Sub New(logicalItemCount As Integer,
                    dataViewFilteredRowCount As Integer,
                    dataViewSortedFirstId As Integer,
                    dataViewSortedLastId As Integer,
                    dataViewProjectedRowCount As Integer,
                    dataViewGroupCount As Integer,
                    treeCollapsedVisibleCount As Integer,
                    treeExpandedVisibleCount As Integer,
                    treeExpandToggleCount As Integer,
                    renderWindowDependencyCount As Integer,
                    findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            Me.LogicalItemCount = Math.Max(0, logicalItemCount)
            Me.DataViewFilteredRowCount = Math.Max(0, dataViewFilteredRowCount)
            Me.DataViewSortedFirstId = dataViewSortedFirstId
            Me.DataViewSortedLastId = dataViewSortedLastId
            Me.DataViewProjectedRowCount = Math.Max(0, dataViewProjectedRowCount)
            Me.DataViewGroupCount = Math.Max(0, dataViewGroupCount)
            Me.TreeCollapsedVisibleCount = Math.Max(0, treeCollapsedVisibleCount)
            Me.TreeExpandedVisibleCount = Math.Max(0, treeExpandedVisibleCount)
            Me.TreeExpandToggleCount = Math.Max(0, treeExpandToggleCount)
            Me.RenderWindowDependencyCount = Math.Max(0, renderWindowDependencyCount)
            ' A null sequence yields an empty list and null entries are dropped. ToArray takes a
            ' snapshot, so later changes to the caller's sequence do not alter the report.
            _findings = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                (If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)())) _
                .Where(Function(finding) finding IsNot Nothing) _
                .ToArray())
        End Sub

        Friend ReadOnly Property LogicalItemCount As Integer
        Friend ReadOnly Property DataViewFilteredRowCount As Integer
        Friend ReadOnly Property DataViewSortedFirstId As Integer
        Friend ReadOnly Property DataViewSortedLastId As Integer
        Friend ReadOnly Property DataViewProjectedRowCount As Integer
        Friend ReadOnly Property DataViewGroupCount As Integer
        Friend ReadOnly Property TreeCollapsedVisibleCount As Integer
        Friend ReadOnly Property TreeExpandedVisibleCount As Integer
        Friend ReadOnly Property TreeExpandToggleCount As Integer
        Friend ReadOnly Property RenderWindowDependencyCount As Integer

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property HasFindings As Boolean
            Get
                Return _findings.Count > 0
            End Get
        End Property

        Friend ReadOnly Property NoRenderWindowDependency As Boolean
            Get
                Return RenderWindowDependencyCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Every condition must hold. For example, 100000 items, 25000 filtered rows, sorted ids 3
        ''' to 99998, 100000 projected rows, 10 groups and no render dependency gives True. A filter
        ''' keeping all 100000 rows fails the strict less-than check, and so does a filter keeping
        ''' none.
        ''' </summary>
        Friend ReadOnly Property Proves100kDataViewFilterSortGroupIndependentFromRender As Boolean
            Get
                Return LogicalItemCount >= 100000 AndAlso
                    DataViewFilteredRowCount > 0 AndAlso
                    DataViewFilteredRowCount < LogicalItemCount AndAlso
                    DataViewSortedFirstId <= DataViewSortedLastId AndAlso
                    DataViewProjectedRowCount >= 100000 AndAlso
                    DataViewGroupCount >= 10 AndAlso
                    NoRenderWindowDependency
            End Get
        End Property

        ''' <summary>
        ''' The collapsed count must be exactly 1000, so 999 or 1001 fails, while the expanded and
        ''' toggle counts are lower bounds. With 100000 items, 1000 collapsed, 100000 expanded, 1000
        ''' toggles and no render dependency, the result is True.
        ''' </summary>
        Friend ReadOnly Property Proves100kTreeExpandIndependentFromRender As Boolean
            Get
                Return LogicalItemCount >= 100000 AndAlso
                    TreeCollapsedVisibleCount = 1000 AndAlso
                    TreeExpandedVisibleCount >= 100000 AndAlso
                    TreeExpandToggleCount >= 1000 AndAlso
                    NoRenderWindowDependency
            End Get
        End Property

        ''' <summary>
        ''' Any finding blocks readiness whatever its severity, unlike the projection-scope report,
        ''' which only counts Error findings.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Not HasFindings AndAlso
                    Proves100kDataViewFilterSortGroupIndependentFromRender AndAlso
                    Proves100kTreeExpandIndependentFromRender AndAlso
                    NoRenderWindowDependency
            End Get
        End Property

    End Class

End Namespace
