Option Strict On
Option Explicit On

Imports Privarex.UI.Certification
Imports Privarex.UI.Quality

Namespace Verification

    ''' <summary>
    ''' Builds the element coverage from the quality component coverage map and, when given, the
    ''' snapshot of the last run: render-scenario rows take the state of their snapshot entry,
    ''' contract proofs need no PNG.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageBuilder

        ''' <summary>
        ''' Joins the quality component coverage map to the outcomes of a render-verification
        ''' snapshot and gives each coverage item a state. BuildCurrent indexes the snapshot entries
        ''' by scenario id, walks the coverage map in order, looks up each item's scenario in that
        ''' index and lets ResolveState pick the row's state. The rows and a freshly built component
        ''' graph form the report. A Nothing snapshot is allowed and turns every direct or family
        ''' render-scenario row into Missing snapshot.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function BuildCurrent(snapshot As DRAVOLIORenderVerificationSnapshot) As DRAVOLIORenderVerificationElementCoverageReport
            Dim entriesByScenarioId As New Dictionary(Of String, DRAVOLIORenderVerificationEntry)(StringComparer.OrdinalIgnoreCase)
            If snapshot IsNot Nothing Then
                For Each entry As DRAVOLIORenderVerificationEntry In snapshot.Entries
                    ' Ids match case-insensitively; entries with an empty id are never indexed,
                    ' and when two entries share an id the first one wins.
                    If entry.ScenarioId.Length > 0 AndAlso Not entriesByScenarioId.ContainsKey(entry.ScenarioId) Then
                        entriesByScenarioId.Add(entry.ScenarioId, entry)
                    End If
                Next
            End If

            Dim rows As New List(Of DRAVOLIORenderVerificationElementCoverageEntry)()
            Dim coverage As DRAVOLIOQualityComponentCoverageReport = DRAVOLIOQualityComponentCoverageMap.BuildCurrent()
            If coverage IsNot Nothing Then
                For Each item As DRAVOLIOQualityComponentCoverageEntry In coverage.Entries
                    ' Null items from the map are skipped and produce no row.
                    If item Is Nothing Then Continue For
                    Dim snapshotEntry As DRAVOLIORenderVerificationEntry = Nothing
                    ' An item without a scenario id, or one whose id has no snapshot entry, keeps
                    ' snapshotEntry as Nothing.
                    If item.ScenarioId.Length > 0 Then entriesByScenarioId.TryGetValue(item.ScenarioId, snapshotEntry)
                    rows.Add(New DRAVOLIORenderVerificationElementCoverageEntry(item, snapshotEntry, ResolveState(item, snapshotEntry)))
                Next
            End If

            Return New DRAVOLIORenderVerificationElementCoverageReport(rows, DRAVOLIOComponentGraphBuilder.Build())
        End Function

        Private Shared Function ResolveState(item As DRAVOLIOQualityComponentCoverageEntry, snapshotEntry As DRAVOLIORenderVerificationEntry) As DRAVOLIORenderVerificationElementCoverageState
            ' Only the direct and family render-scenario kinds depend on the snapshot; every other
            ' kind except Unclassified is a contract proof and needs no PNG.
            Select Case item.CoverageKind
                Case DRAVOLIOQualityComponentCoverageKind.Unclassified
                    Return DRAVOLIORenderVerificationElementCoverageState.Unclassified
                Case DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario, DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario
                    If snapshotEntry Is Nothing Then Return DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot
                    Select Case snapshotEntry.Outcome
                        Case DRAVOLIORenderVerificationOutcome.Passed : Return DRAVOLIORenderVerificationElementCoverageState.Matched
                        Case DRAVOLIORenderVerificationOutcome.BaselineSeeded : Return DRAVOLIORenderVerificationElementCoverageState.VisualReview
                        Case DRAVOLIORenderVerificationOutcome.Failed : Return DRAVOLIORenderVerificationElementCoverageState.Changed
                        ' Any outcome other than Passed, BaselineSeeded or Failed maps to Invalid.
                        Case Else : Return DRAVOLIORenderVerificationElementCoverageState.Invalid
                    End Select
                Case Else
                    Return DRAVOLIORenderVerificationElementCoverageState.ContractProof
            End Select
        End Function

    End Class

End Namespace
