' Records, for each surface-treatment consumer, which pieces of render-verification evidence
' exist, and rolls those records up into a report of whether every expected consumer and public
' gateway member is proven. An entry derives two proofs from its flags and keys: a render proof,
' and a stricter gateway route proof built on top of it. The report copies entries and names once
' in its constructor, dropping Nothing entries and blank or repeated names. It then recounts every
' tally by scanning the entries on each property read. Completion needs the stated status, both
' tallies matching their expected counts exactly, and enough gate and evidence report names.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports Privarex.UI.Rendering

Namespace Verification
''' <summary>
''' Evidence row for one runtime surface/visual consumer after the route
''' remediation. Current render-verification proof requires the catalog
''' scenario, SceneRegistry capture scene and explicit material contract to be
''' present for the same consumer/state.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationSurfaceMaterialProofEntry
    ''' <summary>
    ''' Every string is trimmed, Nothing becomes empty, and the member count is clamped, so the
    ''' derived proof properties can check lengths and counts without null or sign checks.
    ''' </summary>
    Friend Sub New(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                   ByVal consumerDisplayName As String,
                   ByVal scenarioId As String,
                   ByVal componentKey As String,
                   ByVal stateKey As String,
                   ByVal materialKey As String,
                   ByVal publicGatewayMemberCount As Integer,
                   ByVal hasRuntimeSurfaceVisualConsumer As Boolean,
                   ByVal hasPublicSurfaceGateway As Boolean,
                   ByVal hasCatalogScenario As Boolean,
                   ByVal hasRegisteredCaptureScene As Boolean,
                   ByVal hasExplicitMaterialResolution As Boolean)
        Me.ConsumerKind = consumerKind
        Me.ConsumerDisplayName = Normalize(consumerDisplayName)
        Me.ScenarioId = Normalize(scenarioId)
        Me.ComponentKey = Normalize(componentKey)
        Me.StateKey = Normalize(stateKey)
        Me.MaterialKey = Normalize(materialKey)
        ' A negative count such as -3 is stored as 0, which makes HasPublicGatewayMembers False.
        Me.PublicGatewayMemberCount = Math.Max(0, publicGatewayMemberCount)
        Me.HasRuntimeSurfaceVisualConsumer = hasRuntimeSurfaceVisualConsumer
        Me.HasPublicSurfaceGateway = hasPublicSurfaceGateway
        Me.HasCatalogScenario = hasCatalogScenario
        Me.HasRegisteredCaptureScene = hasRegisteredCaptureScene
        Me.HasExplicitMaterialResolution = hasExplicitMaterialResolution
    End Sub

    Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind

    Friend ReadOnly Property ConsumerDisplayName As String

    Friend ReadOnly Property ScenarioId As String

    Friend ReadOnly Property ComponentKey As String

    Friend ReadOnly Property StateKey As String

    Friend ReadOnly Property MaterialKey As String

    Friend ReadOnly Property PublicGatewayMemberCount As Integer

    Friend ReadOnly Property HasRuntimeSurfaceVisualConsumer As Boolean

    Friend ReadOnly Property HasPublicSurfaceGateway As Boolean

    Friend ReadOnly Property HasCatalogScenario As Boolean

    Friend ReadOnly Property HasRegisteredCaptureScene As Boolean

    Friend ReadOnly Property HasExplicitMaterialResolution As Boolean

    ''' <summary>
    ''' True for any count of one or more; the count itself is used only for the report's gateway
    ''' member total.
    ''' </summary>
    Friend ReadOnly Property HasPublicGatewayMembers As Boolean
        Get
            Return PublicGatewayMemberCount > 0
        End Get
    End Property

    ''' <summary>
    ''' HasPublicSurfaceGateway and the member count are not part of this proof, so a consumer
    ''' without a gateway can still be render-proven.
    ''' </summary>
    Friend ReadOnly Property HasCurrentRenderVerificationProof As Boolean
        Get
            ' All four flags and all four keys are needed. For example, if every flag is True but
            ' the material key is "  ", the key trims to empty and the proof is False.
            Return HasRuntimeSurfaceVisualConsumer AndAlso
                   HasCatalogScenario AndAlso
                   HasRegisteredCaptureScene AndAlso
                   HasExplicitMaterialResolution AndAlso
                   ScenarioId.Length > 0 AndAlso
                   ComponentKey.Length > 0 AndAlso
                   StateKey.Length > 0 AndAlso
                   MaterialKey.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Builds on the render proof, so gateway flags alone never count. An entry with a gateway and
    ''' 4 members but no registered capture scene yields False.
    ''' </summary>
    Friend ReadOnly Property HasPublicGatewayRouteMappingProof As Boolean
        Get
            Return HasCurrentRenderVerificationProof AndAlso
                   HasPublicSurfaceGateway AndAlso
                   HasPublicGatewayMembers
        End Get
    End Property

    ''' <summary>
    ''' Used by the constructor so stored strings are never Nothing and have no surrounding
    ''' whitespace.
    ''' </summary>
    Private Shared Function Normalize(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class

''' <summary>
''' Canonical follow-up report for the surface/material treatment proof chain.
''' Runtime consumer proof, public gateway member mapping and verification
''' evidence are tracked separately so a gateway-only, runtime-only or
''' prose-only change cannot promote the dependency.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationSurfaceMaterialProofReport
    ''' <summary>
    ''' Each field wraps a new list built in the constructor, so later changes to the caller's
    ''' sequences do not show up in the report.
    ''' </summary>
    Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)
    Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
    Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)

    Friend Sub New(ByVal status As DRAVOLIORenderVerificationSurfaceMaterialProofStatus,
                   ByVal entries As IEnumerable(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry),
                   ByVal requiredGateNames As IEnumerable(Of String),
                   ByVal evidenceReportNames As IEnumerable(Of String),
                   ByVal expectedRuntimeSurfaceVisualConsumerCount As Integer,
                   ByVal expectedPublicGatewayMemberCount As Integer,
                   ByVal notes As String)
        Me.Status = status
        ' Nothing entries are dropped here, so EntryCount counts only real entries and can be
        ' smaller than the sequence passed in.
        _entries = New ReadOnlyCollection(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)(NormalizeEntries(entries))
        ' Names are trimmed, and blanks and repeats are removed using ordinal, case-sensitive
        ' comparison, so " Gate" and "Gate" collapse into one but "gate" stays separate.
        _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
        _evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))

        ' Negative expected counts become 0, which makes the matching "all proofed" properties
        ' False.
        Me.ExpectedRuntimeSurfaceVisualConsumerCount = Math.Max(0, expectedRuntimeSurfaceVisualConsumerCount)
        Me.ExpectedPublicGatewayMemberCount = Math.Max(0, expectedPublicGatewayMemberCount)
        Me.Notes = Normalize(notes)
    End Sub

    Friend ReadOnly Property Status As DRAVOLIORenderVerificationSurfaceMaterialProofStatus

    Friend ReadOnly Property ExpectedRuntimeSurfaceVisualConsumerCount As Integer

    Friend ReadOnly Property ExpectedPublicGatewayMemberCount As Integer

    Friend ReadOnly Property Notes As String

    Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)
        Get
            Return _entries
        End Get
    End Property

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

    Friend ReadOnly Property EntryCount As Integer
        Get
            Return Entries.Count
        End Get
    End Property

    ''' <summary>
    ''' Recounted by scanning all entries on every read; no result is cached.
    ''' </summary>
    Friend ReadOnly Property CompleteProofCount As Integer
        Get
            Dim count As Integer = 0
            For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In Entries
                If entry IsNot Nothing AndAlso entry.HasCurrentRenderVerificationProof Then count += 1
            Next
            Return count
        End Get
    End Property

    ''' <summary>
    ''' Sums member counts only from entries that carry the full route proof. Entries with 3 and 2
    ''' members, where the second lacks a gateway, give 3.
    ''' </summary>
    Friend ReadOnly Property ProofedPublicGatewayMemberCount As Integer
        Get
            Dim count As Integer = 0
            For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In Entries
                If entry Is Nothing OrElse Not entry.HasPublicGatewayRouteMappingProof Then Continue For
                count += entry.PublicGatewayMemberCount
            Next
            Return count
        End Get
    End Property

    ''' <summary>
    ''' The shortfall against the expected count, floored at zero. Expected 5 with 3 complete gives
    ''' 2, and 7 complete gives 0 rather than -2.
    ''' </summary>
    Friend ReadOnly Property MissingRuntimeConsumerProofCount As Integer
        Get
            Return Math.Max(0, ExpectedRuntimeSurfaceVisualConsumerCount - CompleteProofCount)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same floor as the runtime shortfall, so surplus proven members never show as a
    ''' negative gap.
    ''' </summary>
    Friend ReadOnly Property MissingPublicGatewayProofCount As Integer
        Get
            Return Math.Max(0, ExpectedPublicGatewayMemberCount - ProofedPublicGatewayMemberCount)
        End Get
    End Property

    ''' <summary>
    ''' Needs an exact match on both the entry count and the proven count. Expected 4 with 5
    ''' entries, 4 of them proven, is False, and an expected count of 0 is always False.
    ''' </summary>
    Friend ReadOnly Property HasAllRuntimeSurfaceVisualConsumersProofed As Boolean
        Get
            Return ExpectedRuntimeSurfaceVisualConsumerCount > 0 AndAlso
                   EntryCount = ExpectedRuntimeSurfaceVisualConsumerCount AndAlso
                   CompleteProofCount = ExpectedRuntimeSurfaceVisualConsumerCount
        End Get
    End Property

    ''' <summary>
    ''' Uses equality, so 12 proven members against an expected 10 is False even though none are
    ''' missing.
    ''' </summary>
    Friend ReadOnly Property HasAllPublicGatewayMembersProofed As Boolean
        Get
            Return ExpectedPublicGatewayMemberCount > 0 AndAlso
                   ProofedPublicGatewayMemberCount = ExpectedPublicGatewayMemberCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as HasAllPublicGatewayMembersProofed.
    ''' </summary>
    Friend ReadOnly Property HasAllPublicGatewayMembersRouteMapped As Boolean
        Get
            Return HasAllPublicGatewayMembersProofed
        End Get
    End Property

    ''' <summary>
    ''' The name counts are taken after the trimming and case-sensitive duplicate removal done in
    ''' the constructor.
    ''' </summary>
    Friend ReadOnly Property HasCompleteEvidenceChain As Boolean
        Get
            ' At least one gate name and two distinct evidence report names are needed,
            ' in addition to both proof totals.
            Return RequiredGateNames.Count >= 1 AndAlso
                   EvidenceReportNames.Count >= 2 AndAlso
                   HasAllRuntimeSurfaceVisualConsumersProofed AndAlso
                   HasAllPublicGatewayMembersProofed
        End Get
    End Property

    ''' <summary>
    ''' Neither the status nor the evidence chain is enough alone. A Complete status with only one
    ''' evidence report name is still incomplete.
    ''' </summary>
    Friend ReadOnly Property IsComplete As Boolean
        Get
            Return Status = DRAVOLIORenderVerificationSurfaceMaterialProofStatus.Complete AndAlso
                   HasCompleteEvidenceChain
        End Get
    End Property

    ''' <summary>
    ''' True only if some entry of the given kind is render-proven. An entry of that kind without
    ''' the render proof does not count, and gateway route proof is not required.
    ''' </summary>
    Friend Function ContainsConsumer(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In Entries
            If entry IsNot Nothing AndAlso
               entry.ConsumerKind = consumerKind AndAlso
               entry.HasCurrentRenderVerificationProof Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns an empty list for a Nothing sequence, so the report always holds a collection.
    ''' </summary>
    Private Shared Function NormalizeEntries(ByVal entries As IEnumerable(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)) As List(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)
        Dim items As New List(Of DRAVOLIORenderVerificationSurfaceMaterialProofEntry)
        If entries Is Nothing Then Return items
        For Each entry As DRAVOLIORenderVerificationSurfaceMaterialProofEntry In entries
            If entry IsNot Nothing Then items.Add(entry)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Keeps the first-seen order of names, and List.Contains makes each insert a linear scan of
    ''' the names kept so far.
    ''' </summary>
    Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
        Dim items As New List(Of String)
        If values Is Nothing Then Return items
        For Each value As String In values
            Dim normalized As String = Normalize(value)
            If normalized.Length > 0 AndAlso Not items.Contains(normalized) Then items.Add(normalized)
        Next
        Return items
    End Function

    Private Shared Function Normalize(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class

End Namespace
