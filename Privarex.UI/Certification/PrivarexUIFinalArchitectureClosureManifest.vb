' Holds an immutable record of whether the final architecture closure holds. The record has
' thirteen pass/fail boundary facts, a documentation-debt flag, a status, four fixed name lists
' and a summary sentence. CreateCurrent passes a fixed set of facts to CreateFromFacts, which
' works out the status with ResolveStatus, picks the matching sentence with ResolveSummary, builds
' the four lists from the Create helpers and then calls the constructor. The constructor trims
' every text, turns Nothing into an empty string and copies each list through NormalizeList.
' HasCompleteArchitectureClosureChain, IsClosed and HasClosureBlocker recompute the verdict from
' the stored facts and list counts on every read, so a status passed to the constructor cannot by
' itself make the manifest count as closed.
Option Strict Off
Option Explicit On
Option Infer Off

Namespace Certification

    ''' <summary>
    ''' Internal Enterprise Quality governance manifest for final architecture closure.
    ''' This type is evidence and reporting truth only; it performs no runtime, layout,
    ''' render, visual, theme, verification, demo, or public API operation.
    ''' </summary>
    Friend NotInheritable Class PrivarexUIFinalArchitectureClosureManifest

        ''' <summary>
        ''' The four lists are built once in the constructor from NormalizeList output. They are
        ''' never Nothing, hold only trimmed non-empty strings with no exact duplicates, and keep
        ''' the order in which values first appeared.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
        Private ReadOnly _closedSystemAreas As IReadOnlyList(Of String)
        ''' <summary>
        ''' The status is stored exactly as passed and is not checked against the Boolean facts
        ''' below, which is why IsClosed and HasClosureBlocker look at the facts again.
        ''' </summary>
        Private ReadOnly _Status As PrivarexUIFinalArchitectureClosureStatus
        Private ReadOnly _ClosureName As String
        Private ReadOnly _ClosureId As String
        ''' <summary>
        ''' These fourteen flags are stored verbatim. All of them except
        ''' _HasMonitoredDocumentationDebt feed HasCompleteArchitectureClosureChain, so each one can
        ''' block closure on its own.
        ''' </summary>
        Private ReadOnly _HasVisualSurfaceClosure As Boolean
        Private ReadOnly _HasThemeBoundaryClosure As Boolean
        Private ReadOnly _HasApplicationOwnershipClosure As Boolean
        Private ReadOnly _HasSizeLayoutCompositionBoundaryClosure As Boolean
        Private ReadOnly _HasRenderVerificationEvidenceBoundary As Boolean
        Private ReadOnly _HasPerformanceEvidenceBoundary As Boolean
        Private ReadOnly _HasVirtualizationOwnershipBoundary As Boolean
        Private ReadOnly _HasDemoDisplayOnlyBoundary As Boolean
        Private ReadOnly _HasPublicApiLockdownBoundary As Boolean
        Private ReadOnly _HasNoDeadPaths As Boolean
        Private ReadOnly _HasNoWrappersAdaptersBridges As Boolean
        Private ReadOnly _HasNoRuntimeInGovernance As Boolean
        Private ReadOnly _HasNoPublicTelemetryApi As Boolean
        Private ReadOnly _HasMonitoredDocumentationDebt As Boolean
        ''' <summary>
        ''' Holds the normalized summary; CreateFromFacts supplies it from ResolveSummary, so it
        ''' describes the resolved status rather than free text.
        ''' </summary>
        Private ReadOnly _Summary As String

        ''' <summary>
        ''' Null texts become empty strings, and each sequence is enumerated once into a new list
        ''' wrapped as read-only. Changes the caller makes to its own sequences afterwards therefore
        ''' do not reach the manifest.
        ''' </summary>
        Friend Sub New(status As PrivarexUIFinalArchitectureClosureStatus,
                       closureName As String,
                       closureId As String,
                       hasVisualSurfaceClosure As Boolean,
                       hasThemeBoundaryClosure As Boolean,
                       hasApplicationOwnershipClosure As Boolean,
                       hasSizeLayoutCompositionBoundaryClosure As Boolean,
                       hasRenderVerificationEvidenceBoundary As Boolean,
                       hasPerformanceEvidenceBoundary As Boolean,
                       hasVirtualizationOwnershipBoundary As Boolean,
                       hasDemoDisplayOnlyBoundary As Boolean,
                       hasPublicApiLockdownBoundary As Boolean,
                       hasNoDeadPaths As Boolean,
                       hasNoWrappersAdaptersBridges As Boolean,
                       hasNoRuntimeInGovernance As Boolean,
                       hasNoPublicTelemetryApi As Boolean,
                       hasMonitoredDocumentationDebt As Boolean,
                       requiredGateNames As IEnumerable(Of String),
                       evidenceReportNames As IEnumerable(Of String),
                       ownershipContracts As IEnumerable(Of String),
                       closedSystemAreas As IEnumerable(Of String),
                       summary As String)
            _Status = status
            ' The name and ID are trimmed here even though CreateFromFacts already trims the name,
            ' so a direct constructor call is treated the same way. A blank value stays empty and
            ' later fails HasCompleteArchitectureClosureChain.
            _ClosureName = NormalizeText(closureName)
            _ClosureId = NormalizeText(closureId)
            _HasVisualSurfaceClosure = hasVisualSurfaceClosure
            _HasThemeBoundaryClosure = hasThemeBoundaryClosure
            _HasApplicationOwnershipClosure = hasApplicationOwnershipClosure
            _HasSizeLayoutCompositionBoundaryClosure = hasSizeLayoutCompositionBoundaryClosure
            _HasRenderVerificationEvidenceBoundary = hasRenderVerificationEvidenceBoundary
            _HasPerformanceEvidenceBoundary = hasPerformanceEvidenceBoundary
            _HasVirtualizationOwnershipBoundary = hasVirtualizationOwnershipBoundary
            _HasDemoDisplayOnlyBoundary = hasDemoDisplayOnlyBoundary
            _HasPublicApiLockdownBoundary = hasPublicApiLockdownBoundary
            _HasNoDeadPaths = hasNoDeadPaths
            _HasNoWrappersAdaptersBridges = hasNoWrappersAdaptersBridges
            _HasNoRuntimeInGovernance = hasNoRuntimeInGovernance
            _HasNoPublicTelemetryApi = hasNoPublicTelemetryApi
            _HasMonitoredDocumentationDebt = hasMonitoredDocumentationDebt
            ' Passing Nothing for any sequence gives an empty list instead of an exception. That
            ' empty list then fails the minimum-count checks in
            ' HasCompleteArchitectureClosureChain.
            _requiredGateNames = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            _evidenceReportNames = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            _ownershipContracts = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            _closedSystemAreas = New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(closedSystemAreas))
            ' Normalized like the other texts, so Summary is never Nothing even when a caller
            ' passes no summary.
            _Summary = NormalizeText(summary)
        End Sub

        ''' <summary>
        ''' Returns the stored status, which can disagree with the facts when the constructor is
        ''' called directly. Read IsClosed or HasClosureBlocker when a verdict is needed.
        ''' </summary>
        Friend ReadOnly Property Status As PrivarexUIFinalArchitectureClosureStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property ClosureName As String
            Get
                Return _ClosureName
            End Get
        End Property

        Friend ReadOnly Property ClosureId As String
            Get
                Return _ClosureId
            End Get
        End Property

        Friend ReadOnly Property HasVisualSurfaceClosure As Boolean
            Get
                Return _HasVisualSurfaceClosure
            End Get
        End Property

        Friend ReadOnly Property HasThemeBoundaryClosure As Boolean
            Get
                Return _HasThemeBoundaryClosure
            End Get
        End Property

        Friend ReadOnly Property HasApplicationOwnershipClosure As Boolean
            Get
                Return _HasApplicationOwnershipClosure
            End Get
        End Property

        Friend ReadOnly Property HasSizeLayoutCompositionBoundaryClosure As Boolean
            Get
                Return _HasSizeLayoutCompositionBoundaryClosure
            End Get
        End Property

        Friend ReadOnly Property HasRenderVerificationEvidenceBoundary As Boolean
            Get
                Return _HasRenderVerificationEvidenceBoundary
            End Get
        End Property

        Friend ReadOnly Property HasPerformanceEvidenceBoundary As Boolean
            Get
                Return _HasPerformanceEvidenceBoundary
            End Get
        End Property

        Friend ReadOnly Property HasVirtualizationOwnershipBoundary As Boolean
            Get
                Return _HasVirtualizationOwnershipBoundary
            End Get
        End Property

        Friend ReadOnly Property HasDemoDisplayOnlyBoundary As Boolean
            Get
                Return _HasDemoDisplayOnlyBoundary
            End Get
        End Property

        Friend ReadOnly Property HasPublicApiLockdownBoundary As Boolean
            Get
                Return _HasPublicApiLockdownBoundary
            End Get
        End Property

        Friend ReadOnly Property HasNoDeadPaths As Boolean
            Get
                Return _HasNoDeadPaths
            End Get
        End Property

        Friend ReadOnly Property HasNoWrappersAdaptersBridges As Boolean
            Get
                Return _HasNoWrappersAdaptersBridges
            End Get
        End Property

        Friend ReadOnly Property HasNoRuntimeInGovernance As Boolean
            Get
                Return _HasNoRuntimeInGovernance
            End Get
        End Property

        Friend ReadOnly Property HasNoPublicTelemetryApi As Boolean
            Get
                Return _HasNoPublicTelemetryApi
            End Get
        End Property

        Friend ReadOnly Property HasMonitoredDocumentationDebt As Boolean
            Get
                Return _HasMonitoredDocumentationDebt
            End Get
        End Property

        ''' <summary>
        ''' Always non-null; for manifests from CreateFromFacts it is the ResolveSummary sentence
        ''' for Status.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        ''' <summary>
        ''' The list is exposed as IReadOnlyList over a ReadOnlyCollection, so callers can read and
        ''' count entries but cannot add, remove or replace them.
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

        Friend ReadOnly Property ClosedSystemAreas As IReadOnlyList(Of String)
            Get
                Return _closedSystemAreas
            End Get
        End Property

        ''' <summary>
        ''' True only when the name and ID are non-blank, the lists reach their minimum sizes and
        ''' all thirteen boundary facts are true. The minimums are 10 gates, 10 evidence reports, 10
        ''' ownership contracts and 8 system areas. The documentation-debt flag plays no part. Lists
        ''' from CreateFromFacts hold 19, 25, 41 and 15 entries, and their name and ID are never
        ''' blank, so for those manifests the result depends only on the facts.
        ''' </summary>
        Friend ReadOnly Property HasCompleteArchitectureClosureChain As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                       Not String.IsNullOrWhiteSpace(ClosureId) AndAlso
                       RequiredGateNames.Count >= 10 AndAlso
                       EvidenceReportNames.Count >= 10 AndAlso
                       OwnershipContracts.Count >= 10 AndAlso
                       ClosedSystemAreas.Count >= 8 AndAlso
                       HasVisualSurfaceClosure AndAlso
                       HasThemeBoundaryClosure AndAlso
                       HasApplicationOwnershipClosure AndAlso
                       HasSizeLayoutCompositionBoundaryClosure AndAlso
                       HasRenderVerificationEvidenceBoundary AndAlso
                       HasPerformanceEvidenceBoundary AndAlso
                       HasVirtualizationOwnershipBoundary AndAlso
                       HasDemoDisplayOnlyBoundary AndAlso
                       HasPublicApiLockdownBoundary AndAlso
                       HasNoDeadPaths AndAlso
                       HasNoWrappersAdaptersBridges AndAlso
                       HasNoRuntimeInGovernance AndAlso
                       HasNoPublicTelemetryApi
            End Get
        End Property

        ''' <summary>
        ''' Needs both the complete chain and a Closed or ClosedWithMonitoring status. Example: a
        ''' direct constructor call with status Closed but hasNoDeadPaths False returns False. The
        ''' CreateCurrent manifest has status Closed and a full chain, so it returns True.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return HasCompleteArchitectureClosureChain AndAlso
                       (Status = PrivarexUIFinalArchitectureClosureStatus.Closed OrElse
                        Status = PrivarexUIFinalArchitectureClosureStatus.ClosedWithMonitoring)
            End Get
        End Property

        ''' <summary>
        ''' True for the four Blocked statuses and IncompleteGovernance, and also whenever the chain
        ''' is incomplete, even if the status says Closed. ResolveStatus never returns
        ''' IncompleteGovernance, so that value only arrives through a direct constructor call. For
        ''' manifests from CreateFromFacts this is exactly the opposite of IsClosed, because a
        ''' closed status is produced only when all thirteen facts hold.
        ''' </summary>
        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                Return Status = PrivarexUIFinalArchitectureClosureStatus.BlockedByVisualSurface OrElse
                       Status = PrivarexUIFinalArchitectureClosureStatus.BlockedBySystemBoundaryDrift OrElse
                       Status = PrivarexUIFinalArchitectureClosureStatus.BlockedByEvidenceExecutionPath OrElse
                       Status = PrivarexUIFinalArchitectureClosureStatus.BlockedByPublicApiOrDemoLeak OrElse
                       Status = PrivarexUIFinalArchitectureClosureStatus.IncompleteGovernance OrElse
                       Not HasCompleteArchitectureClosureChain
            End Get
        End Property

        ''' <summary>
        ''' Fixed snapshot: every boundary fact is True and no documentation debt is flagged.
        ''' ResolveStatus therefore yields Closed, the summary is the Closed sentence, and IsClosed
        ''' returns True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As PrivarexUIFinalArchitectureClosureManifest
            Return CreateFromFacts("Privarex UI Final Architecture Closure & Dead-Path Lockdown",
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   True,
                                   False)
        End Function

        ''' <summary>
        ''' Builds a consistent manifest from raw facts. The status and summary are derived here
        ''' rather than supplied, so they always match the facts. The closure ID and the four lists
        ''' are fixed and do not change with the arguments.
        ''' </summary>
        Friend Shared Function CreateFromFacts(closureName As String,
                                               hasVisualSurfaceClosure As Boolean,
                                               hasThemeBoundaryClosure As Boolean,
                                               hasApplicationOwnershipClosure As Boolean,
                                               hasSizeLayoutCompositionBoundaryClosure As Boolean,
                                               hasRenderVerificationEvidenceBoundary As Boolean,
                                               hasPerformanceEvidenceBoundary As Boolean,
                                               hasVirtualizationOwnershipBoundary As Boolean,
                                               hasDemoDisplayOnlyBoundary As Boolean,
                                               hasPublicApiLockdownBoundary As Boolean,
                                               hasNoDeadPaths As Boolean,
                                               hasNoWrappersAdaptersBridges As Boolean,
                                               hasNoRuntimeInGovernance As Boolean,
                                               hasNoPublicTelemetryApi As Boolean,
                                               hasMonitoredDocumentationDebt As Boolean) As PrivarexUIFinalArchitectureClosureManifest
            ' The status is resolved first because both the constructor and ResolveSummary need
            ' it.
            Dim resolvedStatus As PrivarexUIFinalArchitectureClosureStatus = ResolveStatus(
                hasVisualSurfaceClosure,
                hasThemeBoundaryClosure,
                hasApplicationOwnershipClosure,
                hasSizeLayoutCompositionBoundaryClosure,
                hasRenderVerificationEvidenceBoundary,
                hasPerformanceEvidenceBoundary,
                hasVirtualizationOwnershipBoundary,
                hasDemoDisplayOnlyBoundary,
                hasPublicApiLockdownBoundary,
                hasNoDeadPaths,
                hasNoWrappersAdaptersBridges,
                hasNoRuntimeInGovernance,
                hasNoPublicTelemetryApi,
                hasMonitoredDocumentationDebt)
            ' A Nothing or whitespace-only name falls back to the default title; otherwise only
            ' surrounding whitespace is removed. Example: "  Closure A  " becomes "Closure A".
            Dim resolvedName As String = If(String.IsNullOrWhiteSpace(closureName),
                                            "Privarex UI Final Architecture Closure & Dead-Path Lockdown",
                                            closureName.Trim())
            ' The ID argument is a constant, so every manifest built here carries the same ID
            ' whatever facts are passed.
            Return New PrivarexUIFinalArchitectureClosureManifest(
                resolvedStatus,
                resolvedName,
                "DRAVOLIO-PLATFORM-FINAL-ARCHITECTURE-CLOSURE-DEAD-PATH-LOCKDOWN-2026-06-20",
                hasVisualSurfaceClosure,
                hasThemeBoundaryClosure,
                hasApplicationOwnershipClosure,
                hasSizeLayoutCompositionBoundaryClosure,
                hasRenderVerificationEvidenceBoundary,
                hasPerformanceEvidenceBoundary,
                hasVirtualizationOwnershipBoundary,
                hasDemoDisplayOnlyBoundary,
                hasPublicApiLockdownBoundary,
                hasNoDeadPaths,
                hasNoWrappersAdaptersBridges,
                hasNoRuntimeInGovernance,
                hasNoPublicTelemetryApi,
                hasMonitoredDocumentationDebt,
                CreateRequiredGates(),
                CreateEvidenceReports(),
                CreateOwnershipContracts(),
                CreateClosedSystemAreas(),
                ResolveSummary(resolvedStatus))
        End Function

        ''' <summary>
        ''' Tests the fact groups in a fixed priority order and returns at the first group that
        ''' fails, so when several facts are false only the earliest group is reported. Example:
        ''' theme closure False and public API lockdown False gives BlockedBySystemBoundaryDrift,
        ''' because that group is tested before the public API group.
        ''' </summary>
        Private Shared Function ResolveStatus(hasVisualSurfaceClosure As Boolean,
                                              hasThemeBoundaryClosure As Boolean,
                                              hasApplicationOwnershipClosure As Boolean,
                                              hasSizeLayoutCompositionBoundaryClosure As Boolean,
                                              hasRenderVerificationEvidenceBoundary As Boolean,
                                              hasPerformanceEvidenceBoundary As Boolean,
                                              hasVirtualizationOwnershipBoundary As Boolean,
                                              hasDemoDisplayOnlyBoundary As Boolean,
                                              hasPublicApiLockdownBoundary As Boolean,
                                              hasNoDeadPaths As Boolean,
                                              hasNoWrappersAdaptersBridges As Boolean,
                                              hasNoRuntimeInGovernance As Boolean,
                                              hasNoPublicTelemetryApi As Boolean,
                                              hasMonitoredDocumentationDebt As Boolean) As PrivarexUIFinalArchitectureClosureStatus
            ' A false no-runtime-in-governance fact is reported under the visual-surface status,
            ' not under a separate value. Reordering these blocks changes which status wins when
            ' several facts fail.
            If Not hasVisualSurfaceClosure OrElse
               Not hasNoRuntimeInGovernance Then
                Return PrivarexUIFinalArchitectureClosureStatus.BlockedByVisualSurface
            End If
            ' Theme, application ownership, size/layout composition, virtualization ownership and
            ' dead-path facts all map to the same status, so the result does not say which of the
            ' five failed.
            If Not hasThemeBoundaryClosure OrElse
               Not hasApplicationOwnershipClosure OrElse
               Not hasSizeLayoutCompositionBoundaryClosure OrElse
               Not hasVirtualizationOwnershipBoundary OrElse
               Not hasNoDeadPaths Then
                Return PrivarexUIFinalArchitectureClosureStatus.BlockedBySystemBoundaryDrift
            End If
            ' Reached only when the visual-surface and system-boundary groups have passed;
            ' render-verification and performance evidence share this status.
            If Not hasRenderVerificationEvidenceBoundary OrElse
               Not hasPerformanceEvidenceBoundary Then
                Return PrivarexUIFinalArchitectureClosureStatus.BlockedByEvidenceExecutionPath
            End If
            ' Demo isolation, public API lockdown, wrapper/adapter/bridge and telemetry facts form
            ' the last blocking group.
            If Not hasDemoDisplayOnlyBoundary OrElse
               Not hasPublicApiLockdownBoundary OrElse
               Not hasNoWrappersAdaptersBridges OrElse
               Not hasNoPublicTelemetryApi Then
                Return PrivarexUIFinalArchitectureClosureStatus.BlockedByPublicApiOrDemoLeak
            End If
            ' Reached only when all thirteen facts are true. The debt flag turns the result into
            ' ClosedWithMonitoring and never blocks closure.
            If hasMonitoredDocumentationDebt Then
                Return PrivarexUIFinalArchitectureClosureStatus.ClosedWithMonitoring
            End If
            Return PrivarexUIFinalArchitectureClosureStatus.Closed
        End Function

        ''' <summary>
        ''' Maps each status to a fixed sentence. Case Else covers IncompleteGovernance and any
        ''' other value, so the result is never Nothing.
        ''' </summary>
        Private Shared Function ResolveSummary(status As PrivarexUIFinalArchitectureClosureStatus) As String
            Select Case status
                ' Chosen by CreateFromFacts only when every fact holds and no documentation debt
                ' is flagged.
                Case PrivarexUIFinalArchitectureClosureStatus.Closed
                    Return "The current Privarex UI architecture is closed: Application-owned control admission, system boundaries, SizeLayout-owned surface geometry vocabulary, evidence paths, limited public surface material gateway truth, RenderVerification surface material proof coverage, read-only Diagnostics Dashboard foundation, Command / Action System foundation, Data Binding / ViewModel Binding foundation, demo isolation, and dead-path lockdown are complete."
                Case PrivarexUIFinalArchitectureClosureStatus.ClosedWithMonitoring
                    Return "The current Privarex UI architecture is closed, with monitored documentation debt recorded for follow-up without opening unrestricted runtime or public paths."
                ' Also used when only the no-runtime-in-governance fact fails, because
                ' ResolveStatus sends that case to this status.
                Case PrivarexUIFinalArchitectureClosureStatus.BlockedByVisualSurface
                    Return "Final architecture closure is blocked by VisualSurface root, policy/runtime/governance, route, or scope drift."
                Case PrivarexUIFinalArchitectureClosureStatus.BlockedBySystemBoundaryDrift
                    Return "Final architecture closure is blocked by Theme, Application ownership, SizeLayout, Composition, Layout, layout surface role, Virtualization, or dead-path boundary drift."
                Case PrivarexUIFinalArchitectureClosureStatus.BlockedByEvidenceExecutionPath
                    Return "Final architecture closure is blocked by proof/evidence logic attempting to execute captures, scenarios, or runtime work."
                Case PrivarexUIFinalArchitectureClosureStatus.BlockedByPublicApiOrDemoLeak
                    Return "Final architecture closure is blocked by public API, public telemetry, wrapper/adapter/bridge, or demo-owned platform logic leakage."
                Case Else
                    Return "Final architecture closure is incomplete because one or more governance facts are missing."
            End Select
        End Function

        ''' <summary>
        ''' Nineteen distinct gate names, above the ten that HasCompleteArchitectureClosureChain
        ''' requires. Cutting this list below ten would turn a closed manifest into a blocked one
        ''' without any fact changing.
        ''' </summary>
        Private Shared Function CreateRequiredGates() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "quality-orchestrator",
                "quality-asset-presence",
                "architecture-validation",
                "application-ownership-closure",
                "component-coverage-map",
                "render-verification-coverage",
                "render-verification-element-coverage-closure",
                "dead-path-closure",
                "size-layout-runtime-verification",
                "size-layout-element-closure",
                "render-hit-bounds-closure",
                "localization-runtime-ownership",
                "output-application-route",
                "performance-diagnostics-orchestration",
                "render-verification-readiness",
                "surface-material-proof",
                "certification-orchestration-closure",
                "commercial-gate",
                "sdk-harness"})
        End Function

        ''' <summary>
        ''' Twenty-five distinct report file names; the chain check needs at least ten after
        ''' normalization.
        ''' </summary>
        Private Shared Function CreateEvidenceReports() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIO_SURFACE_VISUAL_SYSTEM_SINGLE_ROOT_RUNTIME_GOVERNANCE_2026_06_20.md",
                "DRAVOLIO_SURFACE_VISUAL_SYSTEM_THEME_NEUTRALITY_2026_06_20.md",
                "DRAVOLIO_SURFACE_VISUAL_SYSTEM_RUNTIME_ROUTE_CLOSURE_2026_06_20.md",
                "DRAVOLIO_SURFACE_VISUAL_SYSTEM_RESPONSIBILITY_SPLIT_2026_06_20.md",
                "DRAVOLIO_PUBLIC_SURFACE_MATERIAL_GATEWAY_TRUTH_CLOSURE_2026_06_20.md",
                "DRAVOLIO_RENDER_VERIFICATION_SURFACE_MATERIAL_PROOF_CATCHUP_2026_06_20.md",
                "DRAVOLIO_LAYOUT_SURFACE_BOUNDARY_HARDENING_2026_06_20.md",
                "DRAVOLIO_SURFACE_VISUAL_SYSTEM_FINAL_CONSUMER_PROOF_ALIGNMENT_2026_06_20.md",
                "DRAVOLIO_APPLICATION_OWNERSHIP_CLOSURE_2026_07_01.md",
                "DRAVOLIO_SIZE_LAYOUT_ELEMENT_CLOSURE_2026_07_01.md",
                "DRAVOLIO_RENDER_HIT_BOUNDS_CLOSURE_2026_07_01.md",
                "DRAVOLIO_RENDER_VERIFICATION_ELEMENT_COVERAGE_CLOSURE_2026_07_01.md",
                "DRAVOLIO_DEAD_PATH_PARALLEL_PATH_CLOSURE_2026_07_01.md",
                "DRAVOLIO_LOCALIZATION_RUNTIME_OWNERSHIP_CLOSURE_2026_07_01.md",
                "DRAVOLIO_RENDER_VERIFICATION_FINAL_CLOSURE_EVIDENCE_GOVERNANCE_2026_06_18.md",
                "DRAVOLIO_PERFORMANCE_FINAL_CLOSURE_AUDIT_DEAD_PATH_LOCKDOWN_2026_06_18.md",
                "DRAVOLIO_VIRTUALIZATION_FINAL_CLOSURE_COMMERCIAL_SCALE_GOVERNANCE_2026_06_18.md",
                "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_READINESS_FINAL_CLOSURE_2026_06_19.md",
                "DRAVOLIO_FLOATRUNTIME_OVERLAY_GOVERNANCE_FINAL_CLOSURE_2026_06_19.md",
                "PRIVAREX_UI_CERTIFICATION_CENTER_COMMERCIAL_EVIDENCE_SURFACE_2026_06_19.md",
                "DRAVOLIO_SDK_RELEASE_READINESS_PUBLIC_CONTRACT_FREEZE_2026_06_19.md",
                "DRAVOLIO_DIAGNOSTICS_DASHBOARD_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_COMMAND_ACTION_SYSTEM_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_DATA_BINDING_VIEWMODEL_FOUNDATION_2026_06_21.md",
                "PRIVAREX_UI_FINAL_ARCHITECTURE_CLOSURE_DEAD_PATH_LOCKDOWN_2026_06_20.md"})
        End Function

        ''' <summary>
        ''' Forty-one type names against a minimum of ten in the chain check; the list includes this
        ''' manifest type itself.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOSurfaceTreatmentConsumerCatalog",
                "DRAVOLIOSurfaceTreatmentResolver",
                "DRAVOLIOPublicSurfaceMaterialGatewayManifest",
                "DRAVOLIORenderVerificationSurfaceMaterialProofAudit",
                "DRAVOLIORenderVerificationSurfaceMaterialProofReport",
                "DRAVOLIOLayoutSurfaceBoundaryAudit",
                "DRAVOLIOLayoutSurfaceRole",
                "DRAVOLIOApplicationOwnershipClosureAudit",
                "DRAVOLIOApplicationOwnershipClosureReport",
                "DRAVOLIOSizeLayoutElementClosureAudit",
                "DRAVOLIOSizeLayoutElementClosureReport",
                "DRAVOLIOSizeLayoutElementClosureFinding",
                "DRAVOLIORenderHitBoundsClosureAudit",
                "DRAVOLIORenderHitBoundsClosureReport",
                "DRAVOLIORenderHitBoundsClosureFinding",
                "DRAVOLIORenderVerificationElementCoverageClosureAudit",
                "DRAVOLIORenderVerificationElementCoverageClosureReport",
                "DRAVOLIORenderVerificationElementCoverageClosureFinding",
                "DRAVOLIOLocalizationRuntimeOwnershipAudit",
                "DRAVOLIOLocalizationRuntimeOwnershipReport",
                "DRAVOLIOLocalizationRuntimeOwnershipFinding",
                "DRAVOLIODeadPathClosureAudit",
                "DRAVOLIODeadPathClosureReport",
                "DRAVOLIODeadPathClosureFinding",
                "DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit",
                "DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual",
                "DRAVOLIOSurfaceThemeProfileResolver",
                "DRAVOLIORenderVerificationGovernanceClosureManifest",
                "DRAVOLIOPerformanceGovernanceClosureManifest",
                "DRAVOLIOVirtualizationGovernanceClosureManifest",
                "DRAVOLIODataGridCommercialRuntimeClosureManifest",
                "DRAVOLIOFloatRuntimeGovernanceClosureManifest",
                "PrivarexUICertificationManifest",
                "PrivarexUISdkReleaseReadinessManifest",
                "DRAVOLIODiagnosticsDashboardBuilder",
                "DRAVOLIODiagnosticsDashboardSnapshot",
                "DRAVOLIOCommandRegistry",
                "DRAVOLIOCommandRegistrySnapshot",
                "DRAVOLIOViewModelBinder",
                "DRAVOLIOViewModelBindingSnapshot",
                "PrivarexUIFinalArchitectureClosureManifest"})
        End Function

        ''' <summary>
        ''' Fifteen area names against a minimum of eight in the chain check.
        ''' </summary>
        Private Shared Function CreateClosedSystemAreas() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "VisualSurface",
                "ThemeSystem",
                "ApplicationSystem",
                "SizeLayoutSystem",
                "CompositionSystem",
                "RenderVerificationSystem",
                "PerformanceSystem",
                "VirtualizationSystem",
                "DiagnosticsDashboardSystem",
                "CommandActionSystem",
                "DataBindingSystem",
                "LocalizationSystem",
                "QualitySourceTree",
                "ProductShowcaseDemoBoundary",
                "PublicApiCommercialBoundary"})
        End Function

        ''' <summary>
        ''' Builds a new list: each value is trimmed, Nothing and whitespace-only values are
        ''' dropped, and a value equal to one already kept is skipped. Contains uses ordinal,
        ''' case-sensitive equality, so "Gate" and "gate" both stay. Example: {" a ", "a", "",
        ''' Nothing, "A"} gives {"a", "A"}.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            ' A Nothing sequence gives an empty list instead of throwing; the minimum counts
            ' reject it later.
            If values Is Nothing Then Return result
            For Each value As String In values
                Dim normalized As String = NormalizeText(value)
                ' The duplicate test runs after trimming, so " x" and "x" count as the same entry
                ' and only the first is kept.
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Null-safe trim used for every stored text, so no string property of the manifest returns
        ''' Nothing.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
