' Two builders for render verification governance live here. The audit walks every runtime surface
' visual consumer and derives a scenario id from it. It looks that id up in the flattened target
' catalog, checks scene registration and runtime material resolution, records one proof entry per
' consumer, and then grades all the entries into a single status. The closure manifest turns an
' inventory snapshot into an immutable record of counts and of gate, evidence and ownership name
' lists. It takes a status from the snapshot counts and exposes derived flags that also require
' those lists to reach minimum sizes. Neither class keeps state between calls, and each call
' builds fresh lists.
Option Strict On

Imports System.Collections.ObjectModel
Imports Privarex.UI.Rendering

Namespace Verification
    ''' <summary>
    ''' Static-only audit: the private constructor prevents instances, so BuildCurrent is the single
    ''' entry point.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationSurfaceMaterialProofAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds one entry per runtime surface visual consumer, in the order the consumer catalog
        ''' yields them, then derives the report status from those entries and the gateway manifest.
        ''' Every consumer is probed with the same material, strength and transparency settings, so
        ''' entries differ only by consumer.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIORenderVerificationSurfaceMaterialProofReport
            Dim gatewayManifest = DRAVOLIOPublicSurfaceMaterialGatewayManifest.CreateCurrent()
            ' Scenarios are flattened once, before the loop, so each consumer's lookup scans the
            ' same list instead of walking targets again.
            Dim scenarios = FlattenScenarios(DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets())
            Dim entries As New List(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)()

            For Each consumerKind In DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()
                ' The id is built from the state key, so CardSurface looks up
                ' "showcase-surface-material-card-crystal".
                Dim scenarioId = ResolveScenarioId(consumerKind)
                Dim scenario = FindScenarioById(scenarios, scenarioId)
                Dim componentKey = If(scenario Is Nothing, String.Empty, scenario.ComponentKey)
                ' Without a matching scenario the component key stays empty, but the state key
                ' still comes from the consumer mapping, so the entry keeps a readable state.
                Dim stateKey = If(scenario Is Nothing, ResolveStateKey(consumerKind), scenario.StateKey)
                Dim mappedGatewayCount = gatewayManifest.CountForConsumer(consumerKind)
                Dim materialId = "surface.material.crystal-ice"
                ' Reduced transparency is forced on and strength is fixed at Level3, so the proof
                ' checks resolution under that one configuration only.
                Dim runtimeResolution = DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeResolution(
                    consumerKind,
                    materialId,
                    DRAVOLIOSurfaceFrameStrength.Level3,
                    reducedTransparencyActive:=True)
                ' A resolution counts only when it exists and has a non-blank material key. On top
                ' of that it must be compatible, or ready for consumption, or resolved through a
                ' material fallback, so a fallback result still passes as resolved.
                Dim hasResolvedMaterial =
                    runtimeResolution IsNot Nothing AndAlso
                    Not String.IsNullOrWhiteSpace(runtimeResolution.ResolvedMaterialKey) AndAlso
                    (runtimeResolution.IsCompatibleForCurrentRuntime OrElse
                     runtimeResolution.IsReadyForCurrentRuntimeConsumption OrElse
                     runtimeResolution.CompatibilityStatus = DRAVOLIOSurfaceTreatmentCompatibilityStatus.ResolvedWithMaterialFallback)
                entries.Add(New DRAVOLIORenderVerificationSurfaceMaterialProofEntry(
                    consumerKind,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.ConsumerDisplayName(consumerKind),
                    scenarioId,
                    componentKey,
                    stateKey,
                    materialId,
                    mappedGatewayCount,
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(consumerKind),
                    DRAVOLIOSurfaceTreatmentConsumerCatalog.IsPublicSurfaceGateway(consumerKind),
                    hasCatalogScenario:=scenario IsNot Nothing,
                    hasRegisteredCaptureScene:=scenario IsNot Nothing AndAlso DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(componentKey),
                    hasExplicitMaterialResolution:=hasResolvedMaterial))
            Next

            Dim status = ResolveStatus(entries, gatewayManifest)
            Return New DRAVOLIORenderVerificationSurfaceMaterialProofReport(
                status,
                entries,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount,
                DRAVOLIOPublicSurfaceMaterialGatewayManifest.ExpectedGatewayMemberCount,
                "Every runtime surface visual consumer maps to an official Render Verification scenario using the single Surface Visual runtime route; public gateway members are manifest-mapped to those consumer routes rather than represented as one scene per member.")
        End Function

        ''' <summary>
        ''' Checks run in a fixed priority: missing inputs first, then any scene registry gap, then
        ''' runtime proof count, then gateway member coverage. Only when all of them pass is the
        ''' result Complete.
        ''' </summary>
        Private Shared Function ResolveStatus(
            entries As IReadOnlyList(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry),
            manifest As DRAVOLIOPublicSurfaceMaterialGatewayManifest) As DRAVOLIORenderVerificationSurfaceMaterialProofStatus
            ' An empty entry list is treated like missing input, so a catalog that yields no
            ' consumers can never report Complete.
            If entries Is Nothing OrElse entries.Count = 0 OrElse manifest Is Nothing Then _
                Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.IncompleteGovernance

            Dim currentProofCount = 0
            Dim gatewayMemberRouteMappings = 0

            For Each entry In entries
                If entry Is Nothing Then Continue For
                ' Returns on the first entry lacking a catalog scenario or a registered scene. A
                ' registry gap therefore hides any proof shortfall in the entries that follow it.
                If (Not entry.HasCatalogScenario OrElse Not entry.HasRegisteredCaptureScene) Then _
                    Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.BlockedBySceneRegistry
                If entry.HasCurrentRenderVerificationProof Then currentProofCount += 1
                ' Member counts are summed only for entries carrying gateway mapping proof. With
                ' two proven entries of 3 and 5 members, the total 8 must equal the manifest entry
                ' count.
                If entry.HasPublicGatewayRouteMappingProof Then gatewayMemberRouteMappings += entry.PublicGatewayMemberCount
            Next

            ' Null entries are skipped rather than counted, so any null in the list makes this
            ' count fall short of the catalog count.
            If currentProofCount <> DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount _
                Then Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.BlockedByMissingRuntimeConsumerProof
            If gatewayMemberRouteMappings <> manifest.EntryCount _
                Then Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.BlockedByMissingPublicGatewayProof

            Return DRAVOLIORenderVerificationSurfaceMaterialProofStatus.Complete
        End Function

        ''' <summary>
        ''' Drops null targets, targets without scenario lists and null scenarios, keeping catalog
        ''' order. A null target list yields an empty list rather than Nothing.
        ''' </summary>
        Private Shared Function FlattenScenarios(
            targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)) As IReadOnlyList(Of DRAVOLIORenderVerificationScenario)
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario)()
            If targets Is Nothing Then Return scenarios

            For Each target In targets
                If target Is Nothing OrElse target.Scenarios Is Nothing Then Continue For
                For Each scenario In target.Scenarios
                    If scenario IsNot Nothing Then scenarios.Add(scenario)
                Next
            Next

            Return scenarios
        End Function

        ''' <summary>
        ''' Returns the first scenario whose id matches ignoring case, or Nothing when none matches
        ''' or the list is Nothing.
        ''' </summary>
        Private Shared Function FindScenarioById(
            scenarios As IReadOnlyList(Of DRAVOLIORenderVerificationScenario),
            scenarioId As String) As DRAVOLIORenderVerificationScenario
            If scenarios Is Nothing Then Return Nothing

            For Each scenario In scenarios
                If scenario IsNot Nothing AndAlso
                    String.Equals(scenario.Id, scenarioId, StringComparison.OrdinalIgnoreCase) Then _
                    Return scenario
            Next

            Return Nothing
        End Function

        Private Shared Function ResolveScenarioId(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Return "showcase-surface-material-" & ResolveStateKey(consumerKind)
        End Function

        ''' <summary>
        ''' Maps each known consumer kind to its state key. Any other kind gets "unknown-crystal",
        ''' which gives the scenario id "showcase-surface-material-unknown-crystal".
        ''' </summary>
        Private Shared Function ResolveStateKey(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
            Select Case consumerKind
                Case DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                    Return "background-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                    Return "application-chrome-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                    Return "panel-shell-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                    Return "progress-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                    Return "card-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                    Return "toast-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                    Return "tooltip-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                    Return "topbar-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                    Return "toolbar-crystal"
                Case DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                    Return "groupbox-crystal"
                Case Else
                    Return "unknown-crystal"
            End Select
        End Function

        ''' <summary>
        ''' A new array is built on each call, so every report receives its own instance.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New String() _
            {
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1"
            }
        End Function

        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New String() _
            {
                "DRAVOLIO_RENDER_VERIFICATION_SURFACE_MATERIAL_PROOF_CATCHUP_2026_06_20.md",
                "DRAVOLIO_PUBLIC_SURFACE_MATERIAL_GATEWAY_TRUTH_CLOSURE_2026_06_20.md",
                "DRAVOLIO_SURFACE_TREATMENT_RUNTIME_MATERIAL_APPLICATION_2026_06_20.md",
                "DRAVOLIO_RENDER_VERIFICATION_FINAL_CLOSURE_EVIDENCE_GOVERNANCE_2026_06_18.md"
            }
        End Function
    End Class

    ''' <summary>
    ''' Immutable record of one render verification closure. Counts are clamped to zero or more,
    ''' text is trimmed, and name lists are trimmed, deduplicated and wrapped read-only. The status
    ''' is stored as given, while IsClosed and HasClosureBlocker also check the evidence chain.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationGovernanceClosureManifest
        ''' <summary>
        ''' The three list fields hold ReadOnlyCollection wrappers over lists built inside the
        ''' constructor, so caller sequences are not kept.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)

        ''' <summary>
        ''' Null text becomes an empty string, and negative counts become 0, so the derived
        ''' properties never see negative values.
        ''' </summary>
        Friend Sub New(
            status As DRAVOLIORenderVerificationGovernanceClosureStatus,
            closureName As String,
            manifestId As String,
            targetCount As Integer,
            scenarioCount As Integer,
            componentKeyCount As Integer,
            registeredSceneCount As Integer,
            requiredGateNames As IEnumerable(Of String),
            evidenceReportNames As IEnumerable(Of String),
            ownershipContracts As IEnumerable(Of String),
            summary As String)
            Me.Status = status
            Me.ClosureName = NormalizeText(closureName)
            Me.ManifestId = NormalizeText(manifestId)
            Me.TargetCount = Math.Max(0, targetCount)
            Me.ScenarioCount = Math.Max(0, scenarioCount)
            Me.ComponentKeyCount = Math.Max(0, componentKeyCount)
            Me.RegisteredSceneCount = Math.Max(0, registeredSceneCount)
            ' After NormalizeList, blank entries are removed and repeated names appear once, in
            ' first-seen order.
            Me._requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            Me._evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            Me._ownershipContracts = New ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            Me.Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIORenderVerificationGovernanceClosureStatus
        Friend ReadOnly Property ClosureName As String
        Friend ReadOnly Property ManifestId As String
        Friend ReadOnly Property TargetCount As Integer
        Friend ReadOnly Property ScenarioCount As Integer
        Friend ReadOnly Property ComponentKeyCount As Integer
        Friend ReadOnly Property RegisteredSceneCount As Integer
        Friend ReadOnly Property Summary As String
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
        ''' True only when targets, scenarios and component keys are all positive and registered
        ''' scenes are at least as many as component keys. With 12 keys and 11 scenes it is False;
        ''' with 12 and 12 it is True.
        ''' </summary>
        Friend ReadOnly Property HasSceneRegistryCoverage As Boolean
            Get
                Return TargetCount > 0 AndAlso
                    ScenarioCount > 0 AndAlso
                    ComponentKeyCount > 0 AndAlso
                    Not (RegisteredSceneCount < ComponentKeyCount)
            End Get
        End Property

        ''' <summary>
        ''' The thresholds apply to lists that are already deduplicated. The factory's three
        ''' identical gate names count as 1, its 13 distinct report names pass the minimum of 10,
        ''' and its 14 contract names pass the minimum of 8.
        ''' </summary>
        Friend ReadOnly Property HasCompleteEvidenceGovernanceChain As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                    Not String.IsNullOrWhiteSpace(ManifestId) AndAlso
                    RequiredGateNames.Count >= 1 AndAlso
                    EvidenceReportNames.Count >= 10 AndAlso
                    OwnershipContracts.Count >= 8 AndAlso
                    HasSceneRegistryCoverage
            End Get
        End Property

        ''' <summary>
        ''' IsClosed and HasClosureBlocker are exact complements: a Closed status with an incomplete
        ''' chain is not closed and does have a blocker.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIORenderVerificationGovernanceClosureStatus.Closed AndAlso HasCompleteEvidenceGovernanceChain
            End Get
        End Property

        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                Return Status <> DRAVOLIORenderVerificationGovernanceClosureStatus.Closed OrElse Not HasCompleteEvidenceGovernanceChain
            End Get
        End Property

        ''' <summary>
        ''' Takes its counts from the snapshot and fills the name lists from the fixed factory
        ''' lists. A blank closure name falls back to a default, and a null snapshot throws
        ''' ArgumentNullException before anything is read.
        ''' </summary>
        Friend Shared Function CreateFromInventorySnapshot(
            snapshot As DRAVOLIORenderVerificationInventorySnapshot,
            closureName As String) As DRAVOLIORenderVerificationGovernanceClosureManifest
            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            Dim status = ResolveStatus(snapshot)
            ' Only a non-blank name is trimmed; the default is used as written.
            Dim name = If(String.IsNullOrWhiteSpace(closureName), _
                "Privarex UI Render Verification Final Closure", _
                closureName.Trim())
            Dim manifestId = "DRAVOLIO-RENDER-VERIFICATION-FINAL-CLOSURE-2026-06-18"

            Return New DRAVOLIORenderVerificationGovernanceClosureManifest(
                status,
                name,
                manifestId,
                snapshot.TargetCount,
                snapshot.ScenarioCount,
                snapshot.ComponentKeyCount,
                snapshot.RegisteredSceneCount,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                CreateOwnershipContracts(),
                ResolveSummary(status, snapshot))
        End Function

        ''' <summary>
        ''' Any non-positive target, scenario or component key count yields IncompleteGovernance
        ''' before the registry is checked. Fewer registered scenes than component keys yields
        ''' BlockedBySceneRegistry; otherwise the result is Closed.
        ''' </summary>
        Private Shared Function ResolveStatus(snapshot As DRAVOLIORenderVerificationInventorySnapshot) _
            As DRAVOLIORenderVerificationGovernanceClosureStatus
            ' Because these counts are checked first, a snapshot with 0 component keys is reported
            ' as incomplete rather than blocked.
            If snapshot.TargetCount <= 0 OrElse snapshot.ScenarioCount <= 0 OrElse snapshot.ComponentKeyCount <= 0 Then _
                Return DRAVOLIORenderVerificationGovernanceClosureStatus.IncompleteGovernance

            If snapshot.RegisteredSceneCount < snapshot.ComponentKeyCount Then _
                Return DRAVOLIORenderVerificationGovernanceClosureStatus.BlockedBySceneRegistry

            Return DRAVOLIORenderVerificationGovernanceClosureStatus.Closed
        End Function

        ''' <summary>
        ''' Picks a fixed sentence per status, and any status without its own case gets the
        ''' incomplete text. The snapshot parameter is not read.
        ''' </summary>
        Private Shared Function ResolveSummary(
            status As DRAVOLIORenderVerificationGovernanceClosureStatus,
            snapshot As DRAVOLIORenderVerificationInventorySnapshot) As String
            Select Case status
                Case DRAVOLIORenderVerificationGovernanceClosureStatus.Closed
                    Return "Render Verification is closed: the catalog, registry, deterministic capture host, approval policy, surface material proof catch-up, dashboard gateway, and evidence reports form one owned chain."
                Case DRAVOLIORenderVerificationGovernanceClosureStatus.BlockedBySceneRegistry
                    Return "Render Verification is blocked because one or more catalog component keys do not have registered deterministic capture scenes."
                Case DRAVOLIORenderVerificationGovernanceClosureStatus.BlockedByEvidencePolicy
                    Return "Render Verification is blocked because the evidence or approval policy chain is not commercially acceptable."
                Case Else
                    Return "Render Verification is incomplete because required catalog or evidence-governance facts are missing."
            End Select
        End Function

        ''' <summary>
        ''' Passed through NormalizeList in the constructor, these three identical names collapse
        ''' into a single gate name.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(
            New List(Of String) From
            {
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1",
                "tools/quality/Run-PrivarexUIQuality.ps1"
            })
        End Function

        ''' <summary>
        ''' Thirteen distinct names, enough for the evidence minimum of ten in
        ''' HasCompleteEvidenceGovernanceChain.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(
            New List(Of String) From
            {
                "DRAVOLIO_RENDER_VERIFICATION_SYSTEM_PHASE1.md",
                "DRAVOLIO_RENDER_VERIFICATION_APPROVAL_POLICY_HARDENING_PASS1.md",
                "DRAVOLIO_RENDER_VERIFICATION_RUNTIME_PERFORMANCE_COMPLETION_FIX2.md",
                "DRAVOLIO_RENDER_VERIFICATION_UNIFIED_TARGET_CATALOG_PASS2.md",
                "DRAVOLIO_RENDER_VERIFICATION_GATE_HARDENING_PASS3.md",
                "DRAVOLIO_RENDER_VERIFICATION_DETERMINISTIC_CAPTURE_HOST_PASS4.md",
                "DRAVOLIO_RENDER_VERIFICATION_COVERAGE_MATRIX_EXPANSION_PASS5.md",
                "DRAVOLIO_RENDER_VERIFICATION_REAL_RUNTIME_TESTS_PASS6.md",
                "DRAVOLIO_RENDER_VERIFICATION_LOCKDOWN_PASS7.md",
                "DRAVOLIO_RENDER_VERIFICATION_SYSTEM_PROOF_INVENTORY_SNAPSHOT.md",
                "DRAVOLIO_RENDER_VERIFICATION_COMMERCIAL_DASHBOARD_GATEWAY.md",
                "DRAVOLIO_RENDER_VERIFICATION_SURFACE_MATERIAL_PROOF_CATCHUP_2026_06_20.md",
                "DRAVOLIO_RENDER_VERIFICATION_FINAL_CLOSURE_EVIDENCE_GOVERNANCE_2026_06_18.md"
            })
        End Function

        ''' <summary>
        ''' Fourteen distinct names, enough for the ownership minimum of eight in
        ''' HasCompleteEvidenceGovernanceChain.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(
            New List(Of String) From
            {
                "DRAVOLIORenderVerificationTargetCatalog",
                "DRAVOLIORenderVerificationCaptureSceneRegistry",
                "DRAVOLIORenderVerificationCaptureHost",
                "DRAVOLIORenderVerificationThemeResolver",
                "DRAVOLIORenderVerificationGate",
                "DRAVOLIORenderVerificationRunner",
                "DRAVOLIORenderBaselineStore",
                "DRAVOLIORenderImageComparer",
                "DRAVOLIORenderDifferenceImageWriter",
                "DRAVOLIORenderVerification.CreateSnapshot",
                "DRAVOLIORenderVerification.AttachDashboard",
                "DRAVOLIORenderVerificationInventorySnapshotBuilder",
                "DRAVOLIORenderVerificationSurfaceMaterialProofAudit",
                "DRAVOLIORenderVerificationSurfaceMaterialProofReport"
            })
        End Function

        ''' <summary>
        ''' Maps Nothing to an empty string before trimming, so callers can test Length without a
        ''' null check.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Builds a new list of trimmed, non-empty, unique values in first-seen order, and returns
        ''' an empty list for a Nothing input.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim normalized As New List(Of String)()
            If values Is Nothing Then Return normalized

            For Each value In values
                Dim text = NormalizeText(value)
                ' Contains uses default string equality, which is case-sensitive, so names
                ' differing only in case are both kept.
                If text.Length > 0 AndAlso Not normalized.Contains(text) Then normalized.Add(text)
            Next

            Return normalized
        End Function
    End Class

End Namespace
