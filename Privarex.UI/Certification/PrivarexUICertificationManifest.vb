Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Certification

    ''' <summary>
    ''' The declared Privarex UI certification manifest: one entry per certification area with its
    ''' owner contract, gate and evidence report. Areas proven by a Quality Orchestrator gate are
    ''' declared Certified; the others are declared evidence under monitoring. Building it runs no
    ''' gate and no runtime work, so its proof matrix is DeclaredOnly.
    ''' </summary>
    Friend NotInheritable Class PrivarexUICertificationManifest

        ''' <summary>The number of tests in the SDK harness baseline (eng/tests).</summary>
        Friend Const SdkHarnessBaselineTestCount As Integer = 48

        ''' <summary>
        ''' Every declaration but the last two points at this one script as its gate.
        ''' </summary>
        Private Const QualityGate As String = "tools/quality/Run-PrivarexUIQuality.ps1"

        ''' <summary>Area key, display name, closure contract, gate; True where an orchestrator gate proves it.</summary>
        Private Shared ReadOnly Declarations As (Key As String, DisplayName As String, Contract As String, Gate As String, GateProven As Boolean)() = {
            ("quality-orchestrator", "Quality Orchestrator", "DRAVOLIOQualityOrchestrator", QualityGate, True),
            ("quality-asset-presence", "Quality assets", "DRAVOLIOQualityAssetPresenceGate", QualityGate, True),
            ("final-architecture-closure", "Architecture validation", "DRAVOLIOArchitectureValidator", QualityGate, True),
            ("application-ownership-closure", "Application ownership", "DRAVOLIOApplicationOwnershipClosureAudit", QualityGate, True),
            ("component-coverage-map", "Component coverage", "DRAVOLIOQualityComponentCoverageMap", QualityGate, True),
            ("render-verification-coverage", "Render coverage graph", "DRAVOLIORenderVerificationCoverageAudit", QualityGate, True),
            ("render-verification-element-coverage-closure", "Render element coverage", "DRAVOLIORenderVerificationElementCoverageClosureAudit", QualityGate, True),
            ("render-verification", "Visual proof", "DRAVOLIORenderVerificationReport", QualityGate, True),
            ("showcase-surface-materials", "Surface Material Live Lab", "DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit", QualityGate, True),
            ("dead-path-closure", "Dead paths", "DRAVOLIODeadPathClosureAudit", QualityGate, True),
            ("size-layout-runtime-verification", "Size/Layout runtime", "DRAVOLIOSizeLayoutRuntimeVerificationAudit", QualityGate, True),
            ("size-layout-element-closure", "Size/Layout elements", "DRAVOLIOSizeLayoutElementClosureAudit", QualityGate, True),
            ("render-hit-bounds-closure", "Render / hit bounds", "DRAVOLIORenderHitBoundsClosureAudit", QualityGate, True),
            ("localization-runtime-ownership", "Localization runtime", "DRAVOLIOLocalizationRuntimeOwnershipAudit", QualityGate, True),
            ("output-application-route", "Output product", "DRAVOLIOOutputApplicationRouteAudit", QualityGate, True),
            ("performance-diagnostics-orchestration", "Performance diagnostics", "DRAVOLIOPerformanceDiagnosticsOrchestrationAudit", QualityGate, True),
            ("certification-orchestration-closure", "Certification orchestration", "DRAVOLIOCertificationOrchestrationClosureAudit", QualityGate, True),
            ("performance", "Performance", "DRAVOLIOPerformanceReleaseCertificationManifest", QualityGate, False),
            ("virtualization", "Large data", "DRAVOLIOVirtualizationGovernanceClosureManifest", QualityGate, False),
            ("datagrid", "DataGrid", "DRAVOLIODataGridCommercialRuntimeClosureManifest", QualityGate, False),
            ("floatruntime", "Floating UI", "DRAVOLIOFloatRuntimeGovernanceClosureManifest", QualityGate, False),
            ("sdk-release-readiness", "SDK API", "PrivarexUISdkReleaseReadinessManifest", QualityGate, False),
            ("commercial-gate", "Commercial gate", "PrivarexUIFinalArchitectureClosureManifest", "eng/ci", False),
            ("sdk-harness", "SDK tests", "PrivarexUISdkHarness", "eng/tests/Run-PrivarexUISdkHarness.ps1", False)
        }

        ''' <summary>
        ''' The entries are copied into a read-only list, so the manifest cannot change after it is
        ''' built.
        ''' </summary>
        Private Sub New(entries As IEnumerable(Of PrivarexUICertificationEntry), proofMatrix As DRAVOLIOCertificationProofMatrix, expectedSdkHarnessCount As Integer)
            Me.Entries = New ReadOnlyCollection(Of PrivarexUICertificationEntry)(entries.ToList())
            Me.ProofMatrix = proofMatrix
            Me.ExpectedSdkHarnessCount = expectedSdkHarnessCount
        End Sub

        ''' <summary>The current declared manifest; equal to CreateDeclaredCurrent.</summary>
        Friend Shared Function CreateCurrent() As PrivarexUICertificationManifest
            ' No orchestrator result is applied here, so this returns the same declared state as
            ' CreateDeclaredCurrent.
            Return CreateDeclaredCurrent()
        End Function

        ''' <summary>The manifest as declared, before any Quality Orchestrator result is applied.</summary>
        Friend Shared Function CreateDeclaredCurrent() As PrivarexUICertificationManifest
            Dim entries As New List(Of PrivarexUICertificationEntry)()
            For Each d In Declarations
                ' The key is upper-cased and its hyphens become underscores, for example
                ' "dead-path-closure" gives "DRAVOLIO_DEAD_PATH_CLOSURE_CERTIFICATION.md".
                Dim evidence As String = "DRAVOLIO_" & d.Key.ToUpperInvariant().Replace("-"c, "_"c) & "_CERTIFICATION.md"
                ' GateProven picks the factory: True builds a Certified entry, False an entry of
                ' declared evidence that stays monitored.
                If d.GateProven Then
                    entries.Add(PrivarexUICertificationEntry.Certified(d.Key, d.DisplayName, d.Contract, d.Gate, evidence,
                                                                      d.DisplayName & " is proven by its Quality Orchestrator gate."))
                Else
                    entries.Add(PrivarexUICertificationEntry.EvidenceDeclared(d.Key, d.DisplayName, d.Contract, d.Gate, evidence,
                                                                             d.DisplayName & " is declared evidence and stays monitored until a gate proves it."))
                End If
            Next
            ' Since nothing ran, the proof matrix is DeclaredOnly and the expected harness count
            ' is the 48-test baseline.
            Return New PrivarexUICertificationManifest(entries, DRAVOLIOCertificationProofMatrix.DeclaredOnly(), SdkHarnessBaselineTestCount)
        End Function

        Friend ReadOnly Property Entries As IReadOnlyList(Of PrivarexUICertificationEntry)
        Friend ReadOnly Property ProofMatrix As DRAVOLIOCertificationProofMatrix
        Friend ReadOnly Property ExpectedSdkHarnessCount As Integer

        Friend ReadOnly Property CertifiedEntryCount As Integer
            Get
                ' Null entries are skipped here, while HasCertificationBlocker treats them as
                ' blockers.
                Return Entries.Where(Function(e) e IsNot Nothing AndAlso e.IsCertified).Count()
            End Get
        End Property

        Friend ReadOnly Property HasCertificationBlocker As Boolean
            Get
                ' A null entry counts as a blocker, so one missing entry keeps the manifest from
                ' being Certified.
                Return Entries.Any(Function(e) e Is Nothing OrElse e.HasBlocker)
            End Get
        End Property

        ''' <summary>
        ''' At least one entry, every entry with a complete evidence pointer, and no system key twice.
        ''' </summary>
        Friend ReadOnly Property HasCompleteCommercialEvidenceSurface As Boolean
            Get
                ' An empty manifest, a null entry, or any entry without a complete evidence
                ' pointer fails at once, before keys are compared.
                If Entries.Count = 0 OrElse Entries.Any(Function(e) e Is Nothing OrElse Not e.HasCompleteEvidencePointer) Then Return False
                ' Keys are compared case-insensitively, so "performance" and "Performance" give
                ' one distinct key for two entries, and the check returns False.
                Return Entries.Select(Function(e) e.SystemKey).Distinct(StringComparer.OrdinalIgnoreCase).Count() = Entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Empty gives IncompleteGovernance; a Blocked entry gives Blocked; any other blocker
        ''' (incomplete governance or evidence pointer) IncompleteGovernance; any entry not fully
        ''' Certified gives CertifiedWithMonitoring; otherwise Certified.
        ''' </summary>
        Friend ReadOnly Property Status As PrivarexUICertificationStatus
            Get
                ' The checks run in order and the first match wins; an empty manifest is
                ' incomplete, never Certified.
                If Entries.Count = 0 Then Return PrivarexUICertificationStatus.IncompleteGovernance
                ' Blocked is checked before the generic blocker test, so one Blocked entry reports
                ' Blocked even when other entries are null or incomplete.
                If Entries.Any(Function(e) e IsNot Nothing AndAlso e.Status = PrivarexUICertificationStatus.Blocked) Then Return PrivarexUICertificationStatus.Blocked
                If HasCertificationBlocker Then Return PrivarexUICertificationStatus.IncompleteGovernance
                ' No entry is null by this point, because a null would have made
                ' HasCertificationBlocker True, so e.Status is read without a null check. With the
                ' declared data, the seven declared-only areas make this CertifiedWithMonitoring.
                If Entries.Any(Function(e) e.Status <> PrivarexUICertificationStatus.Certified) Then Return PrivarexUICertificationStatus.CertifiedWithMonitoring
                Return PrivarexUICertificationStatus.Certified
            End Get
        End Property

    End Class

End Namespace
