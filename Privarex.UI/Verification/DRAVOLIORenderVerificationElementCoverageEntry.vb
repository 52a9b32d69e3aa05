Option Strict On
Option Explicit On

Imports Privarex.UI.Certification

Namespace Verification

    ''' <summary>
    ''' One component descriptor row of the element coverage: its coverage evidence from the
    ''' quality coverage map, joined to the snapshot entry of its scenario when a run produced one.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageEntry

        Friend Sub New(coverage As DRAVOLIOQualityComponentCoverageEntry, snapshotEntry As DRAVOLIORenderVerificationEntry, state As DRAVOLIORenderVerificationElementCoverageState)
            If coverage Is Nothing Then Throw New ArgumentNullException(NameOf(coverage))
            ComponentTypeName = coverage.ComponentTypeName
            CategoryName = coverage.CategoryName
            CoverageKind = coverage.CoverageKind
            EvidenceKey = coverage.EvidenceKey
            TargetId = coverage.TargetId
            ScenarioId = coverage.ScenarioId
            Summary = coverage.Summary
            Me.SnapshotEntry = snapshotEntry
            Me.State = state
        End Sub

        Friend ReadOnly Property ComponentTypeName As String
        Friend ReadOnly Property CategoryName As String
        Friend ReadOnly Property CoverageKind As DRAVOLIOQualityComponentCoverageKind
        Friend ReadOnly Property EvidenceKey As String
        Friend ReadOnly Property TargetId As String
        Friend ReadOnly Property ScenarioId As String
        Friend ReadOnly Property Summary As String

        ''' <summary>The snapshot row of this component's scenario; Nothing before a run or without a scenario.</summary>
        Friend ReadOnly Property SnapshotEntry As DRAVOLIORenderVerificationEntry
        Friend ReadOnly Property State As DRAVOLIORenderVerificationElementCoverageState

        Friend ReadOnly Property StateText As String
            Get
                Select Case State
                    Case DRAVOLIORenderVerificationElementCoverageState.Matched : Return "Matched"
                    Case DRAVOLIORenderVerificationElementCoverageState.VisualReview : Return "Visual review"
                    Case DRAVOLIORenderVerificationElementCoverageState.Changed : Return "Changed"
                    Case DRAVOLIORenderVerificationElementCoverageState.Invalid : Return "Invalid"
                    Case DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot : Return "Missing snapshot"
                    Case DRAVOLIORenderVerificationElementCoverageState.ContractProof : Return "Contract proof"
                    Case Else : Return "Unclassified"
                End Select
            End Get
        End Property

        ''' <summary>How the evidence is routed: a PNG scenario, a family PNG scenario or a contract proof.</summary>
        Friend ReadOnly Property EvidenceRouteText As String
            Get
                Select Case CoverageKind
                    Case DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario : Return "Render Verification PNG"
                    Case DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario : Return "Render Verification family PNG"
                    Case DRAVOLIOQualityComponentCoverageKind.Unclassified : Return String.Empty
                    Case Else : Return "Contract proof: " & CoverageKind.ToString()
                End Select
            End Get
        End Property

    End Class

End Namespace
