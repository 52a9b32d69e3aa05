Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Quality
    ''' <summary>
    ''' Immutable set of control production-gap records. The constructor is private, so instances
    ''' come only from CreateDefault, and the record list cannot change after construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlProductionGapManifest
        ''' <summary>
        ''' Coverage requires exactly this many distinct component ids, not at least this many. A
        ''' ninth component id makes HasExpectedProductControlCoverage False even when all eight
        ''' named controls are present.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8
        ''' <summary>
        ''' Assigned once, in the constructor, and read by every lookup and count below. No member
        ''' reassigns it, so all queries on one instance see the same records in the same order.
        ''' </summary>
        Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOControlProductionGapRecord)

        ''' <summary>
        ''' A Nothing sequence gives an empty manifest rather than an exception. Nothing items are
        ''' dropped, so Records never holds a Nothing entry.
        ''' </summary>
        Private Sub New(records As IEnumerable(Of DRAVOLIOControlProductionGapRecord))
            ' Working buffer for the filtered input. It never leaves the constructor, because only
            ' its array copy is wrapped.
            Dim list As New List(Of DRAVOLIOControlProductionGapRecord)()

            ' With a Nothing argument the loop is skipped and the manifest holds zero records, so
            ' ComponentCount returns 0 instead of 8 and HasExpectedProductControlCoverage is
            ' False.
            If records IsNot Nothing Then
                ' The input is enumerated exactly once, here, so a deferred query runs at
                ' construction time and later changes to its source do not reach the manifest.
                For Each item As DRAVOLIOControlProductionGapRecord In records
                    If item IsNot Nothing Then
                        ' Surviving records keep their input order, which is the order Records
                        ' exposes and the order FindByComponent returns matches in.
                        list.Add(item)
                    End If
                Next
            End If

            ' Copying to an array detaches the manifest from the caller's sequence. The
            ' ReadOnlyCollection wrapper blocks changes made through Records.
            _records = New ReadOnlyCollection(Of DRAVOLIOControlProductionGapRecord)(list.ToArray())
        End Sub

        ''' <summary>
        ''' Each call hands out the same wrapper instance. Casting it to IList and calling Add or a
        ''' setter throws NotSupportedException instead of changing the manifest.
        ''' </summary>
        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOControlProductionGapRecord)
            Get
                Return _records
            End Get
        End Property

        ''' <summary>
        ''' Counts records, not components. The calls in CreateDefault give 3 + 3 + 3 + 3 + 6 + 6 +
        ''' 6 + 7 = 37 records across eight component ids, so Count and the private ComponentCount
        ''' differ.
        ''' </summary>
        Friend ReadOnly Property Count As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>
        ''' Nothing is cached, so each read runs ComponentCount and then up to eight FindByComponent
        ''' scans. AndAlso stops at the first False, so a wrong component count returns before any
        ''' named lookup runs.
        ''' </summary>
        Friend ReadOnly Property HasExpectedProductControlCoverage As Boolean
            Get
                ' Both halves are needed. The distinct count catches extra ids, and the named
                ' checks catch missing or misspelled ones. For example, eight distinct ids with
                ' "tree-grid" in place of "treegrid" pass the count but fail the treegrid check.
                ' Ids are matched ignoring case.
                Return ComponentCount() = ExpectedProductControlCount AndAlso
                       HasGapCoverageFor("treegrid") AndAlso
                       HasGapCoverageFor("pivottable") AndAlso
                       HasGapCoverageFor("kanban") AndAlso
                       HasGapCoverageFor("agenda") AndAlso
                       HasGapCoverageFor("dashboardgrid") AndAlso
                       HasGapCoverageFor("masterdetail") AndAlso
                       HasGapCoverageFor("applayout") AndAlso
                       HasGapCoverageFor("splitview")
            End Get
        End Property

        ''' <summary>
        ''' True when at least one record matches. A blank or Nothing id always gives False.
        ''' </summary>
        Friend Function HasGapCoverageFor(componentId As String) As Boolean
            ' Existence is tested by building the full match list and checking its size. This
            ' costs one full scan even when the first record matches.
            Return FindByComponent(componentId).Count > 0
        End Function

        ''' <summary>
        ''' Matching uses ComponentId only, and gap ids, evidence keys and component names play no
        ''' part. For example, "  KANBAN " trims to "KANBAN", which equals "kanban" ignoring case,
        ''' so the three kanban records from CreateDefault come back in manifest order.
        ''' </summary>
        Friend Function FindByComponent(componentId As String) As IReadOnlyList(Of DRAVOLIOControlProductionGapRecord)
            ' Only the argument is trimmed, and record ids are compared as stored. A record whose
            ' ComponentId has surrounding spaces therefore never matches either " treegrid " or
            ' "treegrid".
            Dim normalizedComponentId As String = If(componentId, String.Empty).Trim()

            ' This local list is wrapped, not copied, on return. No other reference to it survives
            ' the call, so the returned view cannot change afterwards.
            Dim results As New List(Of DRAVOLIOControlProductionGapRecord)()

            ' A blank query returns an empty list instead of matching records that have an empty
            ' ComponentId.
            If normalizedComponentId.Length = 0 Then
                ' Even the blank case returns a new empty collection rather than Nothing, so
                ' callers can read Count or loop without a null check.
                Return New ReadOnlyCollection(Of DRAVOLIOControlProductionGapRecord)(results)
            End If

            ' Linear scan that builds a fresh list on every call. Callers that loop over the
            ' matrix repeat this scan once per component, and more than once when they also call
            ' HasOpenGapFor or AllGapsClosedFor.
            For Each record As DRAVOLIOControlProductionGapRecord In _records
                ' The shared String.Equals accepts a Nothing ComponentId and returns False for it
                ' here, because the query is known to be non-empty at this point.
                ' OrdinalIgnoreCase compares characters without culture rules.
                If record IsNot Nothing AndAlso
                   String.Equals(record.ComponentId, normalizedComponentId, StringComparison.OrdinalIgnoreCase) Then
                    results.Add(record)
                End If
            Next

            ' A new wrapper is built on every call, so two calls with the same id return different
            ' collections with the same contents.
            Return New ReadOnlyCollection(Of DRAVOLIOControlProductionGapRecord)(results)
        End Function

        ''' <summary>
        ''' Looks at IsClosed only and ignores closure evidence. An unknown or blank component id
        ''' has no records and gives False.
        ''' </summary>
        Friend Function HasOpenGapFor(componentId As String) As Boolean
            ' The loop stops at the first open record, so record order affects only how long the
            ' scan runs, not the result.
            For Each record As DRAVOLIOControlProductionGapRecord In FindByComponent(componentId)
                If record IsNot Nothing AndAlso Not record.IsClosed Then
                    ' One open gap is enough for True, however many closed gaps the component also
                    ' has.
                    Return True
                End If
            Next

            ' Reached both for a component whose records are all closed and for a component with
            ' no records at all. Callers that must tell these apart need HasGapCoverageFor or
            ' AllGapsClosedFor.
            Return False
        End Function

        ''' <summary>
        ''' This is stricter than the inverse of HasOpenGapFor, because every record must be closed
        ''' and also carry closure evidence. Suppose all of a component's gaps are closed but one
        ''' lacks evidence. This method then gives False, and HasOpenGapFor also gives False.
        ''' </summary>
        Friend Function AllGapsClosedFor(componentId As String) As Boolean
            ' One lookup serves both the empty check and the loop, so the records tested are
            ' exactly the ones counted.
            Dim componentRecords As IReadOnlyList(Of DRAVOLIOControlProductionGapRecord) = FindByComponent(componentId)

            ' No records means not closed, so an unknown or misspelled component id can never
            ' count as fully closed.
            If componentRecords.Count = 0 Then
                Return False
            End If

            For Each record As DRAVOLIOControlProductionGapRecord In componentRecords
                ' The Nothing test comes first, so OrElse never reads IsClosed on a missing
                ' record. A record that is closed and has evidence passes. A record that is closed
                ' without evidence, or still open, ends the loop with False.
                If record Is Nothing OrElse Not record.IsClosed OrElse Not record.HasClosureEvidence Then
                    Return False
                End If
            Next

            ' Only reached when at least one record exists and each one passed both checks.
            Return True
        End Function

        ''' <summary>
        ''' Counts distinct non-empty ids ignoring case, so "TreeGrid" and "treegrid" count once.
        ''' Records with an empty id are not counted toward coverage.
        ''' </summary>
        Private Function ComponentCount() As Integer
            ' The set uses the same OrdinalIgnoreCase comparison as FindByComponent, so the count
            ' and the named lookups agree on which ids are the same.
            Dim componentIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each record As DRAVOLIOControlProductionGapRecord In _records
                ' Ids are added as stored, without trimming. So "treegrid " with a trailing space
                ' would count as a ninth id and break coverage, while FindByComponent("treegrid")
                ' would not return it.
                If record IsNot Nothing AndAlso record.ComponentId.Length > 0 Then
                    ' HashSet.Add ignores an id that is already present, so the 37 default records
                    ' reduce to 8 entries.
                    componentIds.Add(record.ComponentId)
                End If
            Next

            ' With the ids passed in CreateDefault this is 8, which
            ' HasExpectedProductControlCoverage compares against ExpectedProductControlCount.
            Return componentIds.Count
        End Function

        ''' <summary>
        ''' Builds a new manifest on every call, so callers never share an instance. The gate
        ''' reports duplicate gap ids across all components, and Closed entries without an evidence
        ''' key. Priority numbers restart at 1 within each component, with the final promotion pass
        ''' last. Adding a ninth component id breaks expected coverage unless
        ''' ExpectedProductControlCount and the named checks change with it.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOControlProductionGapManifest
            ' Filled in call order and then handed to the constructor, which copies it. The
            ' manifest does not keep this list.
            Dim records As New List(Of DRAVOLIOControlProductionGapRecord)()

            ' Every entry passes its status explicitly. Leaving it off falls back to the Planned
            ' default instead of Closed.
            AddGap(records, "treegrid", "TreeGrid", "treegrid-writeback-adapters", DRAVOLIOControlProductionGapCategory.DataBinding, "Source write-back adapters", "Closed by Friend-only TreeGrid source write-back adapter proof for label/value edits over DRAVOLIOListItemsSource with validation through normalized row/cell text and failure semantics that keep unsupported sources detached from public adapter exposure.", "TreeGrid.WriteBackAdapters", 1, DRAVOLIOControlProductionGapStatus.Closed)
            ' Within each component the entries are listed in priority order, and Records keeps
            ' that order. Nothing here sorts by priority, so reordering these calls also reorders
            ' lookup results.
            AddGap(records, "treegrid", "TreeGrid", "treegrid-incremental-updates", DRAVOLIOControlProductionGapCategory.Performance, "Incremental source updates", "Closed by incremental add/remove/replace source-change proof preserving selection, expanded state, source revision, bounded row-window behavior, and avoiding full source reprojection for supported DRAVOLIOListItemsSource deltas.", "TreeGrid.IncrementalUpdates", 2, DRAVOLIOControlProductionGapStatus.Closed)
            ' The closure text describes what the entry covers, but this class never reads
            ' closureCondition back. It only passes the text into the record.
            AddGap(records, "treegrid", "TreeGrid", "treegrid-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted TreeGrid ProductionReady promotion: source projection, sort/filter, editing lifecycle, bounded row-window proof, Friend-only write-back adapter, incremental source deltas, benchmark baseline/threshold, keyboard/accessibility stress, public adapter non-exposure, docs/sample boundary, final commercial-readiness closure, and release-freeze evidence are all governed.", "TreeGrid.FinalPromotionPass", 3, DRAVOLIOControlProductionGapStatus.Closed)

            ' The component name "PivotTable" and the id "pivottable" differ only in case. Lookups
            ' use only the id, and the name is passed through to the record without being read
            ' here.
            AddGap(records, "pivottable", "PivotTable", "pivottable-multilevel-grouping", DRAVOLIOControlProductionGapCategory.DataBinding, "Multi-level grouping policy", "Closed by Friend-only PivotTable multi-level grouping proof that composes row/column hierarchy paths into deterministic display labels and stable drilldown keys before projection, without opening OLAP/query engine or public source-adapter ownership.", "PivotTable.MultiLevelGrouping", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "pivottable", "PivotTable", "pivottable-export-writers", DRAVOLIOControlProductionGapCategory.Export, "Export writer policy", "Closed by Friend-only PivotTable in-memory delimited export writer policy over DRAVOLIOPivotExportSnapshot; file, clipboard, Excel, PDF, storage, and dialog ownership remain outside the control.", "PivotTable.ExportWriters", 2, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "pivottable", "PivotTable", "pivottable-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted PivotTable ProductionReady promotion: source projection, aggregation, drilldown/export snapshot, bounded matrix-window proof, deterministic multi-level grouping, in-memory export writer policy, benchmark baseline/threshold, keyboard/accessibility stress, public adapter non-exposure, docs/sample boundary, final commercial-readiness closure, and release-freeze evidence are all governed.", "PivotTable.FinalPromotionPass", 3, DRAVOLIOControlProductionGapStatus.Closed)

            ' The component name here is "KanbanBoard", the id is "kanban" and the evidence keys
            ' start with "Kanban.". Only the id takes part in lookups and coverage, so these
            ' values need not agree.
            AddGap(records, "kanban", "KanbanBoard", "kanban-wip-drop-rules", DRAVOLIOControlProductionGapCategory.Interaction, "WIP and drop-rule contracts", "Closed by Friend-only Kanban drop-rule snapshot proof: legal targets are accepted, missing cards/columns return rejected-drop feedback, requested indexes are normalized, and pointer/keyboard/public move paths share the same bounded board rule contract.", "Kanban.WipDropRules", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "kanban", "KanbanBoard", "kanban-writeback-policy", DRAVOLIOControlProductionGapCategory.DataBinding, "Public write-back policy", "Closed by targeted KanbanBoard ProductionReady promotion: public/manual moves intentionally detach from projected sources instead of mutating external task data; source projection stays Friend-only, no public provider/database/write-back adapter is exposed, and task persistence/workflow/background sync remain outside the control.", "Kanban.WriteBackPolicy", 2, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "kanban", "KanbanBoard", "kanban-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted KanbanBoard ProductionReady promotion: source projection, snapshot/restore, reorder/persistence, WIP/drop-rule proof, intentional source-detach write-back policy, bounded large-board windowing, keyboard/accessibility stress, benchmark baseline/threshold, public adapter non-exposure, docs/sample boundary, final commercial-readiness closure, and release-freeze evidence are all governed.", "Kanban.FinalPromotionPass", 3, DRAVOLIOControlProductionGapStatus.Closed)

            AddGap(records, "agenda", "AgendaView", "agenda-recurrence-timezone", DRAVOLIOControlProductionGapCategory.Scheduling, "Recurrence and time-zone policy", "Closed by Friend-only AgendaView temporal policy proof: the control consumes concrete timestamps, projects deterministic visual day/minute windows across DST-like wall-clock boundaries, keeps recurrence expansion and time-zone databases upstream, and uses deterministic test clocks without opening external calendar providers.", "Agenda.RecurrenceTimeZone", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "agenda", "AgendaView", "agenda-move-resize-contracts", DRAVOLIOControlProductionGapCategory.Interaction, "Event move/resize contracts", "Closed by Friend-only AgendaView event edit proof: move/resize requests validate bounded visual windows, retain selection, reject invalid windows with feedback, and intentionally detach projected sources instead of mutating external calendars or exposing public provider/write-back APIs.", "Agenda.EventMoveResize", 2, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "agenda", "AgendaView", "agenda-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted AgendaView ProductionReady promotion: overlap layout, day/week/month range views, source/range windowing, recurrence/time-zone visual boundary policy, Friend-only event move/resize contracts, benchmark baseline/threshold, keyboard/accessibility stress, public adapter non-exposure, docs/sample boundary, final commercial-readiness closure, and release-freeze evidence are all governed.", "Agenda.FinalPromotionPass", 3, DRAVOLIOControlProductionGapStatus.Closed)

            ' Gap ids for this component start with "dashboard-" rather than the component id.
            ' FindByComponent matches on ComponentId alone, so the prefix has no effect on
            ' lookups.
            AddGap(records, "dashboardgrid", "DashboardGrid", "dashboard-child-hosting", DRAVOLIOControlProductionGapCategory.Hosting, "Child/widget hosting", "Closed by Friend-only hosted-widget lifecycle contract using DRAVOLIOControlBase RegisterChild/UnregisterChild and DRAVOLIOHostingContractClosureGate evidence.", "DashboardGrid.ChildHosting", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "dashboardgrid", "DashboardGrid", "dashboard-provider-refresh", DRAVOLIOControlProductionGapCategory.DataBinding, "Widget provider refresh", "Closed by Friend-only provider refresh contract with revision, selected-key preservation, error/recovered states, and DRAVOLIODashboardProviderMasterDetailStateClosureGate evidence.", "DashboardGrid.ProviderRefresh", 2, DRAVOLIOControlProductionGapStatus.Closed)
            ' A component may hold several gaps in one category, as the two DataBinding entries
            ' here show. Nothing in the manifest requires categories to be unique.
            AddGap(records, "dashboardgrid", "DashboardGrid", "dashboard-public-provider-adapter", DRAVOLIOControlProductionGapCategory.DataBinding, "Public provider adapter policy", "Closed by Friend-only provider adapter policy snapshot proving internal projection-only refresh, no public adapter exposure, no external storage ownership, no shell refresh loop, and DRAVOLIODashboardProviderHostAdoptionClosureGate evidence.", "DashboardGrid.PublicProviderAdapter", 3, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "dashboardgrid", "DashboardGrid", "dashboard-keyboard-resize-thresholds", DRAVOLIOControlProductionGapCategory.Accessibility, "Production keyboard/a11y resize thresholds", "Closed by Friend-only DashboardGrid keyboard resize threshold snapshot proving bounded spans, hosted-widget state, readable resize text, and bounded widget-window behavior under MaxWidgets layouts.", "DashboardGrid.KeyboardResizeThresholds", 4, DRAVOLIOControlProductionGapStatus.Closed)
            ' HasOpenGapFor reads only the Closed status. Whether AllGapsClosedFor also accepts
            ' this entry depends on the record's HasClosureEvidence, which the record type
            ' computes, not this class.
            AddGap(records, "dashboardgrid", "DashboardGrid", "dashboard-benchmark-baselines", DRAVOLIOControlProductionGapCategory.Performance, "Benchmark baselines and thresholds", "Closed by product-control benchmark baseline/threshold policy evidence that captures the official DashboardGrid proof path and applies internal Release|x64 guardrails.", "DashboardGrid.BenchmarkBaselines", 5, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "dashboardgrid", "DashboardGrid", "dashboard-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted DashboardGrid ProductionReady promotion: final commercial-readiness closure, release-freeze evidence, public provider-adapter non-exposure, docs/sample boundary, benchmark baseline/threshold, keyboard/a11y resize thresholds, hosted-widget lifecycle, provider-refresh state, provider-host adoption, and dashboard resize host-sample evidence are all governed.", "DashboardGrid.FinalPromotionPass", 6, DRAVOLIOControlProductionGapStatus.Closed)

            ' masterdetail has six entries, so its priorities run from 1 to 6, as they do for
            ' dashboardgrid and applayout.
            AddGap(records, "masterdetail", "MasterDetailView", "masterdetail-detail-hosting", DRAVOLIOControlProductionGapCategory.Hosting, "Detail hosting contract", "Closed by Friend-only selected-detail lifecycle contract using DRAVOLIOControlBase RegisterChild/UnregisterChild and DRAVOLIOHostingContractClosureGate evidence.", "MasterDetail.DetailHosting", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "masterdetail", "MasterDetailView", "masterdetail-empty-error-states", DRAVOLIOControlProductionGapCategory.Interaction, "Empty/error state foundation", "Closed by Friend-only empty/error visual state snapshot, source-snapshot failure handling, recovered-normal state proof, and DRAVOLIODashboardProviderMasterDetailStateClosureGate evidence.", "MasterDetail.EmptyErrorStates", 2, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "masterdetail", "MasterDetailView", "masterdetail-item-virtualization", DRAVOLIOControlProductionGapCategory.Performance, "Master item virtualization", "Closed by Friend-only bounded master-item window snapshot over 1000 source records with selection, ensure-visible, refresh preservation, and DRAVOLIOMasterDetailSplitViewClosureGate evidence.", "MasterDetail.ItemVirtualization", 3, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "masterdetail", "MasterDetailView", "masterdetail-routing-public-adapter", DRAVOLIOControlProductionGapCategory.Routing, "Routing/public adapter closure", "Closed by Friend-only routing/public-adapter boundary snapshot proving MasterDetailView remains a visual/source-projection surface and does not own routing, PageHost, native shell, or public adapter exposure.", "MasterDetail.RoutingPublicAdapter", 4, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "masterdetail", "MasterDetailView", "masterdetail-public-adapter-approval", DRAVOLIOControlProductionGapCategory.DataBinding, "Public adapter approval", "Closed by targeted MasterDetailView ProductionReady promotion: the public boundary is the existing AddMasterDetailView/manual item/snapshot surface plus a permanent visual/source-projection adapter non-exposure policy; Friend-only source projection remains internal and no external write-back/routing adapter is required.", "MasterDetail.PublicAdapterApproval", 5, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "masterdetail", "MasterDetailView", "masterdetail-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted MasterDetailView ProductionReady promotion: final commercial-readiness closure, release-freeze evidence, adapter non-exposure/non-applicability boundary, docs/sample boundary, benchmark baseline/threshold, keyboard/a11y stress, detail-host lifecycle, empty/error state foundation, bounded item-window proof, source projection, persistence, and routing-shell boundary evidence are all governed.", "MasterDetail.FinalPromotionPass", 6, DRAVOLIOControlProductionGapStatus.Closed)

            AddGap(records, "applayout", "AppLayout", "applayout-child-slot-hosting", DRAVOLIOControlProductionGapCategory.Hosting, "Child-slot hosting", "Closed by Friend-only header/navigation/content/details/status slot lifecycle contract using DRAVOLIOControlBase RegisterChild/UnregisterChild and DRAVOLIOHostingContractClosureGate evidence.", "AppLayout.ChildSlotHosting", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "applayout", "AppLayout", "applayout-routing-ownership", DRAVOLIOControlProductionGapCategory.Routing, "Route/page ownership", "Closed by Friend-only route/page ownership boundary snapshot proving AppLayout remains a visual slot layout surface and does not own routing, PageHost, native shell, or public adapter exposure.", "AppLayout.RoutingOwnership", 2, DRAVOLIOControlProductionGapStatus.Closed)
            ' Several entries in a row share the Routing category. Within the component they are
            ' told apart only by gap id and title.
            AddGap(records, "applayout", "AppLayout", "applayout-responsive-shell-adoption", DRAVOLIOControlProductionGapCategory.Routing, "Responsive shell adoption proof", "Closed by Friend-only host-adoption snapshot proving AppLayout slot/layout snapshots and responsive breakpoint intent can be consumed by a host while router, PageHost, native shell, persistence, and public adapter ownership remain outside AppLayout.", "AppLayout.ResponsiveShellAdoption", 3, DRAVOLIOControlProductionGapStatus.Closed)
            ' The gap id and the evidence key need not share wording ("real-host-adoption" against
            ' "RealHostAdoptionSample"). The manifest does not cross-check them.
            AddGap(records, "applayout", "AppLayout", "applayout-real-host-adoption", DRAVOLIOControlProductionGapCategory.Routing, "Real application-host adoption", "Closed by Friend-only real host-adoption sample evidence proving compact/wide host scenarios, responsive breakpoint intent, hosted slots, release sample coverage, and external router/PageHost/native shell ownership.", "AppLayout.RealHostAdoptionSample", 4, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "applayout", "AppLayout", "applayout-benchmark-baselines", DRAVOLIOControlProductionGapCategory.Performance, "Benchmark baselines and thresholds", "Closed by product-control benchmark baseline/threshold policy evidence that captures the official AppLayout proof path and applies internal Release|x64 guardrails.", "AppLayout.BenchmarkBaselines", 5, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "applayout", "AppLayout", "applayout-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted AppLayout ProductionReady promotion: final commercial-readiness closure, release-freeze evidence, adapter non-applicability, docs/sample boundary, benchmark baseline/threshold, keyboard/a11y stress, hosting, routing-shell, host-adoption, real host-adoption sample, and persistence evidence are all governed.", "AppLayout.FinalPromotionPass", 6, DRAVOLIOControlProductionGapStatus.Closed)

            ' splitview has seven entries, one more than any other component, which is why its
            ' last priority is 7.
            AddGap(records, "splitview", "SplitView", "splitview-child-content-hosting", DRAVOLIOControlProductionGapCategory.Hosting, "Child-content hosting", "Closed by Friend-only left/content/right pane lifecycle contract using DRAVOLIOControlBase RegisterChild/UnregisterChild and DRAVOLIOHostingContractClosureGate evidence.", "SplitView.ChildContentHosting", 1, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "splitview", "SplitView", "splitview-keyboard-splitter", DRAVOLIOControlProductionGapCategory.Accessibility, "Production keyboard splitter", "Closed by Friend-only keyboard splitter contract with focused divider state, bounded small/large increments, collapse/expand behavior, and DRAVOLIOMasterDetailSplitViewClosureGate evidence; shell-level announcements remain outside SplitView.", "SplitView.KeyboardSplitter", 2, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "splitview", "SplitView", "splitview-shell-integration", DRAVOLIOControlProductionGapCategory.Routing, "Shell integration boundary", "Closed by Friend-only shell integration boundary snapshot proving SplitView owns pane ratios/splitter focus only while shell announcements, pane-intent persistence, and host focus coordination remain host responsibilities.", "SplitView.ShellIntegration", 3, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "splitview", "SplitView", "splitview-host-adoption-proof", DRAVOLIOControlProductionGapCategory.Routing, "Host-level adoption proof", "Closed by Friend-only host-adoption snapshot proving a host can consume SplitView pane/splitter snapshots for persistence intent, focus coordination, and announcements without moving shell ownership into SplitView.", "SplitView.HostAdoptionProof", 4, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "splitview", "SplitView", "splitview-real-host-adoption", DRAVOLIOControlProductionGapCategory.Routing, "Real host adoption", "Closed by Friend-only real host-adoption sample evidence proving focus handoff, announcement intent, persistence intent, hosted pane lifecycle, and external native shell ownership.", "SplitView.RealHostAdoptionSample", 5, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "splitview", "SplitView", "splitview-benchmark-baselines", DRAVOLIOControlProductionGapCategory.Performance, "Benchmark baselines and thresholds", "Closed by product-control benchmark baseline/threshold policy evidence that captures the official SplitView proof path and applies internal Release|x64 guardrails.", "SplitView.BenchmarkBaselines", 6, DRAVOLIOControlProductionGapStatus.Closed)
            AddGap(records, "splitview", "SplitView", "splitview-final-promotion-pass", DRAVOLIOControlProductionGapCategory.Documentation, "Final promotion pass", "Closed by targeted SplitView ProductionReady promotion: final commercial-readiness closure, release-freeze evidence, adapter non-applicability, docs/sample boundary, benchmark baseline/threshold, keyboard/a11y stress, hosting, shell, host-adoption, and persistence evidence are all governed.", "SplitView.FinalPromotionPass", 7, DRAVOLIOControlProductionGapStatus.Closed)

            ' Instances are created only here. The 37 records built above are copied into the
            ' manifest's read-only list, and the local list is dropped.
            Return New DRAVOLIOControlProductionGapManifest(records)
        End Function

        ''' <summary>
        ''' Status is optional and defaults to Planned, so a gap is recorded as Planned unless a
        ''' status is passed.
        ''' </summary>
        Private Shared Sub AddGap(records As List(Of DRAVOLIOControlProductionGapRecord),
                                  componentId As String,
                                  componentName As String,
                                  gapId As String,
                                  category As DRAVOLIOControlProductionGapCategory,
                                  title As String,
                                  closureCondition As String,
                                  evidenceKey As String,
                                  priority As Integer,
                                  Optional status As DRAVOLIOControlProductionGapStatus = DRAVOLIOControlProductionGapStatus.Planned)
            ' The argument order differs from AddGap's parameter order, because status moves ahead
            ' of title. Keep this call aligned with the record constructor whenever either
            ' signature changes.
            records.Add(New DRAVOLIOControlProductionGapRecord(
                componentId,
                componentName,
                gapId,
                category,
                status,
                title,
                closureCondition,
                evidenceKey,
                priority
            ))
        End Sub

    End Class
End Namespace
