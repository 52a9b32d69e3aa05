' Turns a commercial readiness decision into an immutable release certification manifest.
' CreateFromDecision picks a status and a summary from the decision and pairs them with fixed gate
' and evidence-report name lists. The constructor then normalizes every text and list input. The
' certification queries combine the stored status with fresh reads of the decision, so IsCertified
' and HasReleaseBlocker depend on both. Lists are trimmed, stripped of blank entries and
' de-duplicated before they are counted, and those counts are what the governance-chain thresholds
' measure.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace Performance

''' <summary>
''' Describes the final release certification manifest for the performance evidence chain.
''' </summary>
Friend NotInheritable Class DRAVOLIOPerformanceReleaseCertificationManifest
    Friend Sub New(status As DRAVOLIOPerformanceReleaseCertificationStatus,
                   decision As DRAVOLIOPerformanceCommercialReadinessDecision,
                   certificationName As String,
                   manifestId As String,
                   requiredGateNames As IEnumerable(Of String),
                   evidenceReportNames As IEnumerable(Of String),
                   summary As String)
        ' Only the decision is mandatory. Null strings become empty, null lists become empty
        ' lists, and the status is stored as given without any check.
        If decision Is Nothing Then Throw New ArgumentNullException(NameOf(decision))

        Me.Status = status
        Me.Decision = decision
        Me.CertificationName = NormalizeText(certificationName)
        Me.ManifestId = NormalizeText(manifestId)
        ' NormalizeList builds a new list, so the read-only wrapper is not tied to the caller's
        ' enumerable and later changes to it do not show through.
        _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
        _evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
        Me.Summary = NormalizeText(summary)
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPerformanceReleaseCertificationStatus
    Friend ReadOnly Property Decision As DRAVOLIOPerformanceCommercialReadinessDecision
    Friend ReadOnly Property CertificationName As String
    Friend ReadOnly Property ManifestId As String
    Friend ReadOnly Property Summary As String

    Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
    Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)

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

    Friend ReadOnly Property HasCompleteGovernanceChain As Boolean
        Get
            ' The counts are taken after NormalizeList, so the gate list needs at least one and the
            ' report list at least seven distinct non-blank entries.
            Return Not String.IsNullOrWhiteSpace(CertificationName) AndAlso
                   Not String.IsNullOrWhiteSpace(ManifestId) AndAlso
                   RequiredGateNames.Count >= 1 AndAlso
                   EvidenceReportNames.Count >= 7 AndAlso
                   Decision.IsEvidenceComplete
        End Get
    End Property

    Friend ReadOnly Property IsCertified As Boolean
        Get
            ' Status alone is not enough. A manifest built directly with Certified still fails
            ' here if a name is blank, a list is short or the decision lacks complete evidence.
            Return HasCompleteGovernanceChain AndAlso
                   (Status = DRAVOLIOPerformanceReleaseCertificationStatus.Certified OrElse
                    Status = DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring)
        End Get
    End Property

    Friend ReadOnly Property HasReleaseBlocker As Boolean
        Get
            ' The decision's own blocker flag is read again rather than trusting Status, because
            ' the constructor accepts any status. An incomplete governance chain also counts as a
            ' blocker, whatever the status says.
            Return Status = DRAVOLIOPerformanceReleaseCertificationStatus.BlockedByRegression OrElse
                   Status = DRAVOLIOPerformanceReleaseCertificationStatus.IncompleteEvidence OrElse
                   Decision.HasRegressionBlocker OrElse
                   Not HasCompleteGovernanceChain
        End Get
    End Property

    ''' <summary>
    ''' Creates the final certification manifest from the commercial readiness decision.
    ''' </summary>
    Friend Shared Function CreateFromDecision(decision As DRAVOLIOPerformanceCommercialReadinessDecision,
                                              certificationName As String) As DRAVOLIOPerformanceReleaseCertificationManifest
        If decision Is Nothing Then Throw New ArgumentNullException(NameOf(decision))

        ' The status is settled first because the summary text is chosen from it.
        Dim resolvedStatus = ResolveStatus(decision)
        ' A null or blank name falls back to the default title. A given name is trimmed here and
        ' trimmed again, with no further effect, in the constructor.
        Dim resolvedName = If(String.IsNullOrWhiteSpace(certificationName),
                      "Privarex UI Performance Release Certification",
                      certificationName.Trim())
        ' The id is a fixed constant, so every manifest from this factory carries the same id
        ' whatever the decision holds.
        Dim resolvedManifestId = "DRAVOLIO-PERFORMANCE-RELEASE-CERTIFICATION-2026-06-18"
        Dim resolvedSummary = ResolveSummary(resolvedStatus, decision)

        ' The fixed lists pass through NormalizeList in the constructor. The seven identical gate
        ' entries collapse to one, and the seven distinct report names stay seven, which meets the
        ' minimums of 1 and 7 in HasCompleteGovernanceChain exactly.
        Return New DRAVOLIOPerformanceReleaseCertificationManifest(
            resolvedStatus,
            decision,
            resolvedName,
            resolvedManifestId,
            CreateRequiredGateNames(),
            CreateEvidenceReportNames(),
            resolvedSummary)
    End Function

    Private Shared Function ResolveStatus(decision As DRAVOLIOPerformanceCommercialReadinessDecision) As DRAVOLIOPerformanceReleaseCertificationStatus
        ' Order matters here. IncompleteEvidence is checked first, then the regression blocker, then evidence
        ' completeness, so a decision that is both blocked and incomplete reports
        ' BlockedByRegression. Required remediation still certifies, but with monitoring.
        If decision.Status = DRAVOLIOPerformanceCommercialReadinessStatus.IncompleteEvidence Then
            Return DRAVOLIOPerformanceReleaseCertificationStatus.IncompleteEvidence
        End If
        If decision.HasRegressionBlocker Then
            Return DRAVOLIOPerformanceReleaseCertificationStatus.BlockedByRegression
        End If
        If Not decision.IsEvidenceComplete Then
            Return DRAVOLIOPerformanceReleaseCertificationStatus.IncompleteEvidence
        End If
        ' Reached only when there is no blocker and the evidence is complete, so a remediation
        ' need lowers the result to CertifiedWithMonitoring instead of blocking certification.
        If decision.RequiresTargetedRemediation Then
            Return DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring
        End If
        Return DRAVOLIOPerformanceReleaseCertificationStatus.Certified
    End Function

    Private Shared Function ResolveSummary(status As DRAVOLIOPerformanceReleaseCertificationStatus,
                                           decision As DRAVOLIOPerformanceCommercialReadinessDecision) As String
        ' Case Else covers IncompleteEvidence and any other status value, so an unexpected status
        ' reads as an incomplete evidence chain.
        Select Case status
            Case DRAVOLIOPerformanceReleaseCertificationStatus.Certified
                Return "The performance release evidence chain is complete, commercially ready, and free of regression blockers."
            Case DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring
                Return "The performance release evidence chain is complete and certified with measured remediation monitoring."
            Case DRAVOLIOPerformanceReleaseCertificationStatus.BlockedByRegression
                Return "The performance release cannot be certified because the readiness decision contains a regression blocker."
            Case Else
                Return "The performance release cannot be certified because the evidence chain is incomplete."
        End Select
    End Function

    Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
        ' Each call returns a new collection. The repeated entries are kept here and are only
        ' removed by the constructor's de-duplication.
        Return New ReadOnlyCollection(Of String)(New List(Of String) From {
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1"})
    End Function

    Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
        ' Exactly seven distinct names, matching the minimum of seven report names in
        ' HasCompleteGovernanceChain. Removing one, or turning one into a duplicate of another,
        ' leaves six after normalization, and the chain is then incomplete.
        Return New ReadOnlyCollection(Of String)(New List(Of String) From {
            "DRAVOLIO_PERFORMANCE_SYSTEM_STABILIZATION_OBSERVABILITY_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_CONSUMER_PRESSURE_LOCKDOWN_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_BUDGET_MATRIX_SCENARIO_HARNESS_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_RUNTIME_PROOF_SCENES_REGRESSION_GATE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_BASELINE_EVIDENCE_TARGETED_REMEDIATION_GATE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_COMMERCIAL_READINESS_REGRESSION_GOVERNANCE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_RELEASE_CERTIFICATION_EVIDENCE_MANIFEST_2026_06_18.md"})
    End Function

    Private Shared Function NormalizeText(value As String) As String
        ' Null becomes an empty string before trimming, so stored text is never null and
        ' whitespace-only input ends up empty.
        Return If(value, String.Empty).Trim()
    End Function

    Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
        Dim normalized As New List(Of String)()
        If values Is Nothing Then Return normalized
        For Each value In values
            Dim text = NormalizeText(value)
            ' First occurrences keep their order. Comparison uses default case-sensitive string
            ' equality after trimming, so " A " and "A" merge into one entry but "a" and "A" stay
            ' separate.
            If text.Length > 0 AndAlso Not normalized.Contains(text) Then normalized.Add(text)
        Next
        Return normalized
    End Function
End Class
End Namespace
