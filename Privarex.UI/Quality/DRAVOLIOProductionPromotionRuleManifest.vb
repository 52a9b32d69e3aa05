' Defines the production-promotion rules for eight product controls. Each record pairs a component
' id and display name with a de-duplicated list of requirement values and a free-text blocker
' summary. The manifest holds those records in a fixed read-only list. Within the class, instances
' come from CreateDefault, which builds four data-control records and four hosting-control records
' through two helpers that differ only in the requirement list they pass. Callers then look
' records up with FindById, ask a record whether it Requires a value, and use
' HasExpectedProductControlCoverage and IsStructurallyValid to confirm the set is complete and
' well formed.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Quality

    ''' <summary>
    ''' An immutable rule for one component: every value is normalized in the constructor and
    ''' nothing can change afterwards.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProductionPromotionRuleRecord

        ''' <summary>
        ''' Holds the cleaned requirement list, which wraps a private array copy, so later changes
        ''' to the sequence passed in do not reach it.
        ''' </summary>
        Private ReadOnly _requirements As IReadOnlyList(Of DRAVOLIOProductionPromotionRequirement)

        Friend Sub New(
            componentId As String,
            displayName As String,
            requirements As IEnumerable(Of DRAVOLIOProductionPromotionRequirement),
            promotionBlockerSummary As String)

            ' Null becomes an empty string and surrounding whitespace is removed, so "  kanban "
            ' is stored as "kanban", while a null id becomes "" and later fails
            ' IsStructurallyValid.
            Me.ComponentId = If(componentId, String.Empty).Trim()
            Me.DisplayName = If(displayName, String.Empty).Trim()
            Me.PromotionBlockerSummary = If(promotionBlockerSummary, String.Empty).Trim()

            ' Drops Unknown and repeated entries but keeps first-seen order. For
            ' example, {A, Unknown, A, B} becomes {A, B}.
            Dim safeRequirements As New List(Of DRAVOLIOProductionPromotionRequirement)()
            ' A null requirements sequence is treated like an empty one, giving a record with no
            ' requirements rather than an exception.
            If requirements IsNot Nothing Then
                For Each requirement In requirements
                    If requirement = DRAVOLIOProductionPromotionRequirement.Unknown Then Continue For
                    ' List.Contains is a linear scan, which stays cheap for the fifteen or twenty
                    ' entries the factories pass.
                    If safeRequirements.Contains(requirement) Then Continue For
                    safeRequirements.Add(requirement)
                Next
            End If

            ' ToArray takes a snapshot, and the ReadOnlyCollection wrapper means callers cannot
            ' add or remove entries through Requirements.
            _requirements = New ReadOnlyCollection(Of DRAVOLIOProductionPromotionRequirement)(safeRequirements.ToArray())
        End Sub

        Friend ReadOnly Property ComponentId As String

        Friend ReadOnly Property DisplayName As String

        Friend ReadOnly Property PromotionBlockerSummary As String

        ''' <summary>
        ''' Returns the same wrapper on each call, in the first-seen order kept by the constructor.
        ''' </summary>
        Friend ReadOnly Property Requirements As IReadOnlyList(Of DRAVOLIOProductionPromotionRequirement)
            Get
                Return _requirements
            End Get
        End Property

        ''' <summary>
        ''' All three parts are needed. A requirements list made only of Unknown entries
        ''' ends up empty and fails here.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' PromotionBlockerSummary is not part of this check, so a record with an empty
                ' summary can still be structurally valid.
                Return ComponentId.Length > 0 AndAlso
                       DisplayName.Length > 0 AndAlso
                       _requirements.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Linear search over the cleaned list. Asking for Unknown always returns False because the
        ''' constructor never stores it.
        ''' </summary>
        Friend Function Requires(requirement As DRAVOLIOProductionPromotionRequirement) As Boolean
            For Each candidate In _requirements
                If candidate = requirement Then Return True
            Next
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Read-only collection of promotion rule records, with lookups by id and a completeness check
    ''' against the fixed set of eight product controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProductionPromotionRuleManifest

        ''' <summary>
        ''' Coverage demands this exact record count, not a minimum, so a ninth record makes
        ''' HasExpectedProductControlCoverage false even when all eight ids are present.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8

        Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOProductionPromotionRuleRecord)

        ''' <summary>
        ''' Private, so within this class instances are created only by CreateDefault.
        ''' </summary>
        Private Sub New(records As IEnumerable(Of DRAVOLIOProductionPromotionRuleRecord))
            Dim safeRecords As New List(Of DRAVOLIOProductionPromotionRuleRecord)()
            If records IsNot Nothing Then
                For Each [record] In records
                    ' Null records are dropped here, so Records and Count never include nulls.
                    If [record] IsNot Nothing Then safeRecords.Add([record])
                Next
            End If

            ' Snapshots into an array and wraps it read-only, so the sequence passed in can change
            ' afterwards without affecting the manifest.
            _records = New ReadOnlyCollection(Of DRAVOLIOProductionPromotionRuleRecord)(safeRecords.ToArray())
        End Sub

        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOProductionPromotionRuleRecord)
            Get
                Return _records
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>
        ''' Requires both the exact count and a match for each of the eight ids. Together these rule
        ''' out duplicates and extras. Eight records must supply eight distinct ids, so a repeated
        ''' id such as a second "kanban" pushes one required id out, and FindById for that id
        ''' returns Nothing.
        ''' </summary>
        Friend ReadOnly Property HasExpectedProductControlCoverage As Boolean
            Get
                Return Count = ExpectedProductControlCount AndAlso
                       FindById("treegrid") IsNot Nothing AndAlso
                       FindById("pivottable") IsNot Nothing AndAlso
                       FindById("kanban") IsNot Nothing AndAlso
                       FindById("agenda") IsNot Nothing AndAlso
                       FindById("dashboardgrid") IsNot Nothing AndAlso
                       FindById("masterdetail") IsNot Nothing AndAlso
                       FindById("applayout") IsNot Nothing AndAlso
                       FindById("splitview") IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the first record whose id matches, ignoring case. A null, empty or
        ''' all-whitespace argument returns Nothing before any scan.
        ''' </summary>
        Friend Function FindById(componentId As String) As DRAVOLIOProductionPromotionRuleRecord
            ' Input is trimmed the same way record ids were trimmed at construction, so " KanBan "
            ' matches the stored "kanban".
            Dim safeId = If(componentId, String.Empty).Trim()
            If safeId.Length = 0 Then Return Nothing

            For Each [record] In _records
                If [record] Is Nothing Then Continue For
                ' Ordinal ignore-case compares character codes without culture rules, so the
                ' result does not depend on the current culture.
                If String.Equals([record].ComponentId, safeId, StringComparison.OrdinalIgnoreCase) Then
                    Return [record]
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the eight records in a fixed order. The blocker summaries are descriptive text
        ''' and no check in this class reads them.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOProductionPromotionRuleManifest
            Dim records As New List(Of DRAVOLIOProductionPromotionRuleRecord)()

            ' Data controls (treegrid, pivottable, kanban, agenda) get the fifteen-entry
            ' requirement list from CreateDataControlRule.
            records.Add(CreateDataControlRule("treegrid", "TreeGrid",
                "Stable-keyed source projection, Friend-only source write-back adapter, incremental add/remove/replace source updates with selection/expanded-state preservation, bounded row-window proof, sort/filter, editing lifecycle, keyboard/accessibility stress, benchmark baseline/threshold policy, public adapter non-exposure, docs/sample boundary, and final promotion/release-freeze evidence are closed for TreeGrid."))

            records.Add(CreateDataControlRule("pivottable", "PivotTable",
                "Source projection, aggregation, drilldown/export snapshot, bounded matrix-window proof, deterministic multi-level grouping policy, in-memory export writer policy, public adapter non-exposure, benchmark baseline/threshold policy, keyboard/accessibility stress, public sample boundary, and final promotion/release-freeze evidence are closed for PivotTable."))

            records.Add(CreateDataControlRule("kanban", "KanbanBoard",
                "Source projection, board snapshot/restore, bounded reorder/drop-rule contract, rejected-drop feedback, keyboard/card movement parity, intentional public source-detach write-back policy, public adapter non-exposure, large-board bounded windowing, benchmark baseline/threshold policy, public sample boundary, and final promotion/release-freeze evidence are closed for KanbanBoard."))

            records.Add(CreateDataControlRule("agenda", "AgendaView",
                "AgendaView production promotion is closed by Friend-only recurrence/time-zone visual boundary proof, event move/resize contract proof, source/range windowing evidence, public adapter non-exposure, benchmark baseline/threshold policy, keyboard/accessibility stress, docs/sample boundary, final commercial-readiness closure, and release-freeze evidence."))

            ' Hosting controls (dashboardgrid, masterdetail, applayout, splitview) get the
            ' twenty-entry list from CreateHostingControlRule.
            records.Add(CreateHostingControlRule("dashboardgrid", "DashboardGrid",
                "Hosted-widget lifecycle, internal provider-refresh contracts, keyboard/a11y resize thresholds, provider adapter non-exposure policy, benchmark baseline/threshold policy, public sample boundary, and final promotion/release-freeze evidence are closed for DashboardGrid."))

            records.Add(CreateHostingControlRule("masterdetail", "MasterDetailView",
                "Detail-host lifecycle, empty/error state foundation, bounded item-window proof, routing/public-adapter boundary, permanent visual/source-projection adapter non-exposure, benchmark baseline/threshold policy, public sample boundary, and final promotion/release-freeze evidence are closed for MasterDetailView."))

            records.Add(CreateHostingControlRule("applayout", "AppLayout",
                "Child-slot lifecycle, route/page ownership boundary, responsive shell host-adoption proof, real host-adoption sample evidence, benchmark baseline/threshold policy, public adapter non-applicability, and final promotion/release-freeze evidence are closed for AppLayout."))

            records.Add(CreateHostingControlRule("splitview", "SplitView",
                "Pane child-content lifecycle, keyboard splitter contract, shell integration boundary, real host-adoption sample evidence, benchmark baseline/threshold policy, public adapter non-applicability, and final promotion/release-freeze evidence are closed for SplitView."))

            Return New DRAVOLIOProductionPromotionRuleManifest(records)
        End Function

        ''' <summary>
        ''' The array has no Unknown or repeated entries, so the record keeps all fifteen
        ''' requirements in this order.
        ''' </summary>
        Private Shared Function CreateDataControlRule(
            componentId As String,
            displayName As String,
            blockerSummary As String) As DRAVOLIOProductionPromotionRuleRecord

            Return New DRAVOLIOProductionPromotionRuleRecord(
                componentId,
                displayName,
                {
                    DRAVOLIOProductionPromotionRequirement.ArchitectureRegistration,
                    DRAVOLIOProductionPromotionRequirement.PublicAddGateway,
                    DRAVOLIOProductionPromotionRequirement.RelationCoverage,
                    DRAVOLIOProductionPromotionRequirement.DedicatedRenderCoverage,
                    DRAVOLIOProductionPromotionRequirement.DataSourceOrHostingContract,
                    DRAVOLIOProductionPromotionRequirement.VirtualizationOrBoundedLayoutProof,
                    DRAVOLIOProductionPromotionRequirement.PerformanceProof,
                    DRAVOLIOProductionPromotionRequirement.PublicAdapterPolicy,
                    DRAVOLIOProductionPromotionRequirement.DocumentationAndSamples,
                    DRAVOLIOProductionPromotionRequirement.MeasuredRuntimeBenchmark,
                    DRAVOLIOProductionPromotionRequirement.BenchmarkBaselineThresholdPolicy,
                    DRAVOLIOProductionPromotionRequirement.KeyboardAccessibilityStressProof,
                    DRAVOLIOProductionPromotionRequirement.RuntimeFaultStrictMode,
                    DRAVOLIOProductionPromotionRequirement.TimeMotionOwnership,
                    DRAVOLIOProductionPromotionRequirement.ControlSpecificProductionGapClosure
                },
                blockerSummary)
        End Function

        ''' <summary>
        ''' Passes the data-control fifteen plus PersistenceContract and four closure requirements,
        ''' twenty in total. Every hosting record therefore Requires PersistenceContract, while no
        ''' data-control record does.
        ''' </summary>
        Private Shared Function CreateHostingControlRule(
            componentId As String,
            displayName As String,
            blockerSummary As String) As DRAVOLIOProductionPromotionRuleRecord

            Return New DRAVOLIOProductionPromotionRuleRecord(
                componentId,
                displayName,
                {
                    DRAVOLIOProductionPromotionRequirement.ArchitectureRegistration,
                    DRAVOLIOProductionPromotionRequirement.PublicAddGateway,
                    DRAVOLIOProductionPromotionRequirement.RelationCoverage,
                    DRAVOLIOProductionPromotionRequirement.DedicatedRenderCoverage,
                    DRAVOLIOProductionPromotionRequirement.DataSourceOrHostingContract,
                    DRAVOLIOProductionPromotionRequirement.VirtualizationOrBoundedLayoutProof,
                    DRAVOLIOProductionPromotionRequirement.PersistenceContract,
                    DRAVOLIOProductionPromotionRequirement.PerformanceProof,
                    DRAVOLIOProductionPromotionRequirement.PublicAdapterPolicy,
                    DRAVOLIOProductionPromotionRequirement.DocumentationAndSamples,
                    DRAVOLIOProductionPromotionRequirement.MeasuredRuntimeBenchmark,
                    DRAVOLIOProductionPromotionRequirement.BenchmarkBaselineThresholdPolicy,
                    DRAVOLIOProductionPromotionRequirement.KeyboardAccessibilityStressProof,
                    DRAVOLIOProductionPromotionRequirement.RuntimeFaultStrictMode,
                    DRAVOLIOProductionPromotionRequirement.TimeMotionOwnership,
                    DRAVOLIOProductionPromotionRequirement.ControlSpecificProductionGapClosure,
                    DRAVOLIOProductionPromotionRequirement.HostingContractClosure,
                    DRAVOLIOProductionPromotionRequirement.RoutingShellBoundaryClosure,
                    DRAVOLIOProductionPromotionRequirement.ProviderHostAdoptionClosure,
                    DRAVOLIOProductionPromotionRequirement.DashboardResizeHostSampleClosure
                },
                blockerSummary)
        End Function

    End Class

End Namespace
