' Builds an immutable closure record from a commercial proof report. The factory derives a status
' from which sub-reports are present and which readiness flags hold, picks a matching summary
' sentence, and fills the gate, evidence and ownership lists from fixed tables. The constructor
' trims every text value and trims and de-duplicates every list, so the counts read later are
' counts of distinct non-blank entries. HasCompleteScaleGovernanceChain checks those counts
' against minimum thresholds and also checks the report's lockdown flag. IsClosed and
' HasClosureBlocker combine that check with the stored status, and nothing can be changed after
' construction.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

Namespace Virtualization

    ''' <summary>
    ''' Internal final closure manifest for the DRAVOLIO virtualization commercial scale governance chain.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationGovernanceClosureManifest

        ''' <summary>
        ''' Takes values as given and normalizes them, so the factory's output and a hand-built
        ''' manifest go through the same trimming and de-duplication. Null text becomes an empty
        ''' string and a null list becomes an empty list instead of an error.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOVirtualizationGovernanceClosureStatus,
                       commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport,
                       closureName As String,
                       closureId As String,
                       requiredGateNames As IEnumerable(Of String),
                       evidenceReportNames As IEnumerable(Of String),
                       ownershipContracts As IEnumerable(Of String),
                       summary As String)
            ' The report is the only argument rejected when null, because
            ' HasCompleteScaleGovernanceChain reads
            ' CommercialProofReport.IsReadyForCommercialLockdown without checking it first.
            If commercialProofReport Is Nothing Then
                Throw New ArgumentNullException(NameOf(commercialProofReport))
            End If

            ' The status is stored without being checked against the report. A direct caller can
            ' therefore pass Closed for a report that ResolveStatus would block, although IsClosed
            ' would still require the chain check to pass.
            _Status = status
            _CommercialProofReport = commercialProofReport
            _ClosureName = NormalizeText(closureName)
            _ClosureId = NormalizeText(closureId)
            ' Each list is copied into a new List and wrapped read-only, so callers see fixed
            ' contents no matter what happens to the sequence they passed in.
            _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            _evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            _ownershipContracts = New ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            _Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOVirtualizationGovernanceClosureStatus
        Friend ReadOnly Property CommercialProofReport As DRAVOLIOVirtualizationCommercialProofReport
        Friend ReadOnly Property ClosureName As String
        Friend ReadOnly Property ClosureId As String
        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' Returns the same read-only wrapper on every call, so callers can hold on to it without
        ''' copying.
        ''' </summary>
        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _evidenceReportNames
            End Get
        End Property

        Friend ReadOnly Property OwnershipContracts As IReadOnlyList(Of String)
            Get
                Return _ownershipContracts
            End Get
        End Property

        ''' <summary>
        ''' Needs a non-blank name and id, at least 1 gate, at least 18 evidence reports and at
        ''' least 14 ownership contracts, counted after de-duplication, plus the report's lockdown
        ''' flag. With the factory's tables the counts are 1, 26 and 44, so for a factory-built
        ''' manifest only the lockdown flag can fail here.
        ''' </summary>
        Friend ReadOnly Property HasCompleteScaleGovernanceChain As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                       Not String.IsNullOrWhiteSpace(ClosureId) AndAlso
                       RequiredGateNames.Count >= 1 AndAlso
                       EvidenceReportNames.Count >= 18 AndAlso
                       OwnershipContracts.Count >= 14 AndAlso
                       CommercialProofReport.IsReadyForCommercialLockdown
            End Get
        End Property

        ''' <summary>
        ''' Both the stored status and the live chain check must agree. A manifest built with status
        ''' Closed but only 13 distinct ownership contracts is therefore not closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIOVirtualizationGovernanceClosureStatus.Closed AndAlso
                       HasCompleteScaleGovernanceChain
            End Get
        End Property

        ''' <summary>
        ''' By De Morgan's law this is exactly Not IsClosed, so for any manifest one and only one of
        ''' the two properties is True.
        ''' </summary>
        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                Return Status <> DRAVOLIOVirtualizationGovernanceClosureStatus.Closed OrElse
                       Not HasCompleteScaleGovernanceChain
            End Get
        End Property

        ''' <summary>
        ''' This is the standard way to build a manifest: status and summary are derived from the
        ''' report, and the three lists come from the fixed tables below. It repeats the null check
        ''' so that ResolveStatus never gets a null report.
        ''' </summary>
        Friend Shared Function CreateFromCommercialProofReport(commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport,
                                                               closureName As String) _
            As DRAVOLIOVirtualizationGovernanceClosureManifest

            If commercialProofReport Is Nothing Then
                Throw New ArgumentNullException(NameOf(commercialProofReport))
            End If

            Dim status As DRAVOLIOVirtualizationGovernanceClosureStatus = ResolveStatus(commercialProofReport)
            ' A null, empty or whitespace-only name falls back to a fixed default, so the chain
            ' check's name test always passes for factory output. Other names are trimmed, which
            ' makes the constructor's trim a no-op here.
            Dim resolvedClosureName As String = If(String.IsNullOrWhiteSpace(closureName),
                                                  "Privarex UI Virtualization Final Closure",
                                                  closureName.Trim())
            ' A single fixed id is used, so every manifest from this factory carries the same
            ' ClosureId.
            Dim closureId As String = "DRAVOLIO-VIRTUALIZATION-FINAL-CLOSURE-2026-06-18"

            ' Status is computed once and passed both to the constructor and to ResolveSummary, so
            ' the summary text always matches the stored status.
            Return New DRAVOLIOVirtualizationGovernanceClosureManifest(status,
                                                                  commercialProofReport,
                                                                  resolvedClosureName,
                                                                  closureId,
                                                                  CreateRequiredGateNames(),
                                                                  CreateEvidenceReportNames(),
                                                                  CreateOwnershipContracts(),
                                                                  ResolveSummary(status, commercialProofReport))
        End Function

        ''' <summary>
        ''' The checks run in a fixed priority order: missing sub-reports first, then consumer
        ''' bypass, then lockdown readiness. Only the first failing stage decides the status.
        ''' </summary>
        Private Shared Function ResolveStatus(commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport) _
            As DRAVOLIOVirtualizationGovernanceClosureStatus

            ' All 14 sub-reports must be present. If any one of them is Nothing, the result is
            ' IncompleteGovernance, even when every readiness flag would also fail.
            If commercialProofReport.BenchmarkSummary Is Nothing OrElse
               commercialProofReport.IntegrationReport Is Nothing OrElse
               commercialProofReport.ProfessionalReadinessReport Is Nothing OrElse
               commercialProofReport.ConsumerBehaviorReport Is Nothing OrElse
               commercialProofReport.ListViewBoundedMeasurementReport Is Nothing OrElse
               commercialProofReport.TileBoxSinglePlanningReport Is Nothing OrElse
               commercialProofReport.ConsumerLifecycleReport Is Nothing OrElse
               commercialProofReport.LargeDataWindowingReport Is Nothing OrElse
               commercialProofReport.LargeDataWindowingCatalogCoverageReport Is Nothing OrElse
               commercialProofReport.ConsumerDiagnosticsReport Is Nothing OrElse
               commercialProofReport.ProjectionScopeReport Is Nothing OrElse
               commercialProofReport.ProjectionScaleReport Is Nothing OrElse
               commercialProofReport.AccessibleRangeReport Is Nothing OrElse
               commercialProofReport.DataGridRenderInvalidationCoalescingReport Is Nothing Then
                Return DRAVOLIOVirtualizationGovernanceClosureStatus.IncompleteGovernance
            End If

            ' For example, a report with all sub-reports present, ConsumerIntegrationReady False
            ' and the lockdown flag also False yields BlockedByConsumerBypass, not
            ' BlockedByCommercialProof.
            If Not commercialProofReport.ConsumerIntegrationReady OrElse
               Not commercialProofReport.AllBindingsRequireInvalidationAndBoundaryAudit Then
                Return DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByConsumerBypass
            End If

            ' This is the same flag HasCompleteScaleGovernanceChain reads. A report that reaches
            ' Closed here therefore also passes that part of the chain check at construction time.
            If Not commercialProofReport.IsReadyForCommercialLockdown Then
                Return DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByCommercialProof
            End If

            Return DRAVOLIOVirtualizationGovernanceClosureStatus.Closed
        End Function

        ''' <summary>
        ''' Maps each status to one fixed sentence. The text depends only on the status argument.
        ''' </summary>
        Private Shared Function ResolveSummary(status As DRAVOLIOVirtualizationGovernanceClosureStatus,
                                               commercialProofReport As DRAVOLIOVirtualizationCommercialProofReport) As String
            Select Case status
                Case DRAVOLIOVirtualizationGovernanceClosureStatus.Closed
                    Return "Virtualization is closed for commercial scale: benchmarks, executed consumer behavior proofs, DRAVOLIOListView 100k variable-height bounded measurement invalidation, DRAVOLIOTileBox 100k single-planning proof, unified consumer dispatcher/lifecycle ownership, shared consumers, domain-specific large-data windowing surfaces, compiled catalog coverage for all component WindowingGate routes, structured diagnostic-code consumer faults, strict consumer diagnostics, explicit projection-scope ownership, 100k source/projection scale proof, accessible virtual-range navigation, DataGrid render/layout invalidation coalescing, invalidation, boundary audit, measurement cache, recycle pool, and scroll-to-index ownership are all governed."
                Case DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByConsumerBypass
                    Return "Virtualization closure is blocked because one or more heavy consumers bypass shared-controller, invalidation, or boundary-audit governance."
                Case DRAVOLIOVirtualizationGovernanceClosureStatus.BlockedByCommercialProof
                    Return "Virtualization closure is blocked because the commercial proof report is not ready for lockdown."
                ' This covers IncompleteGovernance and any other value the enum may hold.
                Case Else
                    Return "Virtualization closure is incomplete because one or more required proof reports are missing."
            End Select
        End Function

        ''' <summary>
        ''' The three entries are identical, so NormalizeList in the constructor reduces them to a
        ''' single gate. That just meets the chain check's minimum of one.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1"
            })
        End Function

        ''' <summary>
        ''' Holds 26 distinct names, so the evidence count stays at 26 after de-duplication. That is
        ''' above the chain check's minimum of 18.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIO_VIRTUALIZED_ITEMS_SYSTEM_PHASE2.md",
                "DRAVOLIO_VIRTUALIZATION_SYSTEM.md",
                "DRAVOLIO_POST_PHASE2_FOUNDATION_COHESION_AUDIT.md",
                "DRAVOLIO_POST_PHASE2_VIRTUALIZATION_INTEGRITY_COHESION_AUDIT_2026_06_14.md",
                "DRAVOLIO_POST_PHASE2_VIRTUALIZATION_PRODUCTION_HARDENING_PASS_2026_06_14.md",
                "DRAVOLIO_POST_PHASE2_VIRTUALIZATION_CONSUMER_BOUNDARY_HARDENING_PASS_2026_06_14.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_PROFESSIONAL_HARDENING_PASS.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_CONSUMER_INTEGRATION_DIAGNOSTICS_LOCKDOWN_PASS1.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_LINEAR_CONSUMERS_LOCKDOWN_PASS2.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_LISTVIEW_CONSUMER_LOCKDOWN_PASS3.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_TREEVIEW_CONSUMER_LOCKDOWN_PASS4.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_TILEGRID_LARGEICON_LOCKDOWN_PASS5.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_FILEEXPLORER_COMPOSED_CONSUMER_LOCKDOWN_PASS6.md",
                "DRAVOLIO_POST_PHASE6_VIRTUALIZATION_FINAL_LOCKDOWN_COMMERCIAL_PROOF_PASS7.md",
                "DRAVOLIO_VIRTUALIZATION_FINAL_CLOSURE_COMMERCIAL_SCALE_GOVERNANCE_2026_06_18.md",
                "DRAVOLIO_VIRTUALIZATION_CONSUMER_BEHAVIOR_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_LISTVIEW_BOUNDED_MEASUREMENT_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_TILEBOX_SINGLE_PLANNING_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_CONSUMER_LIFECYCLE_DISPATCHER_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_LARGE_DATA_WINDOWING_CATALOG_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_LARGE_DATA_WINDOWING_CATALOG_COVERAGE_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_CONSUMER_DIAGNOSTICS_STRICT_MODE_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_PROJECTION_SCOPE_CONTRACT_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_PROJECTION_SCALE_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_ACCESSIBLE_RANGE_PROOF.md",
                "DRAVOLIO_VIRTUALIZATION_DATAGRID_RENDER_INVALIDATION_PROOF.md"
            })
        End Function

        ''' <summary>
        ''' Holds 44 distinct type names. That is well above the chain check's minimum of 14
        ''' ownership contracts.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOVirtualizedItemsController",
                "DRAVOLIOVirtualizationMeasurementCache",
                "DRAVOLIOVirtualizationRecyclePool",
                "DRAVOLIOVirtualizationRealizationPlan",
                "DRAVOLIOVirtualizationScrollRequest",
                "DRAVOLIOVirtualizationAutoInvalidationCoordinator",
                "DRAVOLIOVirtualizationBenchmarkSuite",
                "DRAVOLIOVirtualizationBenchmarkSummary",
                "DRAVOLIOVirtualizationConsumerCatalog",
                "DRAVOLIOVirtualizationIntegrationGate",
                "DRAVOLIOVirtualizationConsumerBehaviorGate",
                "DRAVOLIOListViewBoundedMeasurementGate",
                "DRAVOLIOListViewBoundedMeasurementReport",
                "DRAVOLIOTileBoxSinglePlanningGate",
                "DRAVOLIOTileBoxSinglePlanningReport",
                "DRAVOLIOVirtualizationConsumerLifecycleGate",
                "DRAVOLIOLinearVirtualizationConsumerCoordinator",
                "DRAVOLIOTileGridVirtualizationConsumerCoordinator",
                "DRAVOLIOVirtualizationConsumerBehaviorReport",
                "DRAVOLIOVirtualizationConsumerLifecycleReport",
                "DRAVOLIOLargeDataWindowingCatalog",
                "DRAVOLIOLargeDataWindowingGate",
                "DRAVOLIOLargeDataWindowingReport",
                "DRAVOLIOLargeDataWindowingCatalogCoverageGate",
                "DRAVOLIOLargeDataWindowingCatalogCoverageReport",
                "DRAVOLIOVirtualizationConsumerDiagnosticContexts",
                "DRAVOLIOVirtualizationConsumerDiagnosticCode",
                "DRAVOLIOVirtualizationConsumerFaultDiagnostics",
                "DRAVOLIOVirtualizationConsumerFaultBoundary",
                "DRAVOLIOVirtualizationConsumerFaultDiagnosticReport",
                "DRAVOLIOVirtualizationConsumerDiagnosticsGate",
                "DRAVOLIOVirtualizationConsumerDiagnosticsReport",
                "DRAVOLIOVirtualizationProjectionScopeCatalog",
                "DRAVOLIOVirtualizationProjectionScopeGate",
                "DRAVOLIOVirtualizationProjectionScopeReport",
                "DRAVOLIOVirtualizationProjectionScaleGate",
                "DRAVOLIOVirtualizationProjectionScaleReport",
                "DRAVOLIOVirtualizationAccessibleRangeBinding",
                "DRAVOLIOVirtualizationAccessibleRangeGate",
                "DRAVOLIOVirtualizationAccessibleRangeReport",
                "DRAVOLIODataGridRenderInvalidationCoalescingGate",
                "DRAVOLIODataGridRenderInvalidationCoalescingReport",
                "DRAVOLIOVirtualizationCommercialProofReport",
                "DRAVOLIOVirtualizationCommercialProofGate"
            })
        End Function

        ''' <summary>
        ''' Null becomes an empty string before trimming, so callers never get Nothing back.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Keeps the first occurrence of each trimmed value in its original order and drops values
        ''' that are blank after trimming. For example, {" a", "a", "", "b"} becomes {"a", "b"}.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()

            If values Is Nothing Then
                Return result
            End If

            For Each value As String In values
                Dim normalized As String = NormalizeText(value)
                ' Contains uses ordinal string equality, so "Gate" and "gate" are both kept as
                ' separate entries.
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Backing stores for the three list properties. They are set only in the constructor and
        ''' always hold non-null read-only wrappers.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
    End Class

End Namespace
