' Checks the default public adapter policy manifest and reports each problem as a
' commercial-readiness finding. Passes is true only when that list comes back empty.
' EvaluateFindings builds a fresh manifest on every call and stops early with a single finding if
' building throws or yields Nothing. Otherwise it adds a coverage finding when needed and then
' checks each record in turn, so one record can add several findings. FindPolicy builds its own
' manifest for a single lookup.
Imports System.Collections.Generic
Imports System.Linq
Imports Privarex.UI.Diagnostics

Namespace Quality

    ''' <summary>
    ''' Holds only shared members, and the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPublicAdapterPolicyGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            ' Runs the full evaluation on each call, so a caller that needs both the result and
            ' the findings can call EvaluateFindings once and test Count.
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            Dim manifest As DRAVOLIOPublicAdapterPolicyManifest = Nothing

            Try
                ' Building is wrapped so a throwing factory becomes a "Build" error finding
                ' instead of an exception leaving the gate.
                manifest = DRAVOLIOPublicAdapterPolicyManifest.CreateDefault()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOPublicAdapterPolicyGate.CreateDefault")
                ' Manifest-level findings use "adapter-policy" in place of a component id, while
                ' per-record findings use the record's ComponentId.
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "adapter-policy",
                    "Build",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Public adapter policy manifest could not be built."))
                ' Returns right away because the later checks need a manifest, so the list holds
                ' exactly this one finding.
                Return findings
            End Try

            If manifest Is Nothing Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "adapter-policy",
                    "Manifest",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Public adapter policy manifest is missing."))
                Return findings
            End If

            ' A coverage failure does not stop evaluation, so per-record problems are still
            ' reported alongside it.
            If Not manifest.HasExpectedProductControlCoverage Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "adapter-policy",
                    "Coverage",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Public adapter policy must cover exactly the eight product controls."))
            End If

            ' The set ignores case, so ids "kanban" and "Kanban" count as duplicates.
            Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each [record] As DRAVOLIOPublicAdapterPolicyRecord In manifest.Records
                If [record] Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "adapter-policy",
                        "Record",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "Public adapter policy contains a null record."))
                    Continue For
                End If

                ' HashSet.Add returns False when the id is already present. The duplicate record
                ' still goes through the remaining checks.
                If Not seenIds.Add([record].ComponentId) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        [record].ComponentId,
                        "DuplicateId",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "Public adapter policy id is duplicated."))
                End If

                If Not [record].IsStructurallyValid Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        [record].ComponentId,
                        "Structure",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        [record].DisplayName & " public adapter policy record is structurally invalid."))
                End If

                If Not [record].IsPublicAdapterPolicyReady Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        [record].ComponentId,
                        "AdapterPolicy",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        [record].DisplayName & " public adapter policy is not internally consistent."))
                End If

                ' A record marked FriendOnlyPrototype that also declares a public adapter contract
                ' contradicts itself and is reported.
                If [record].ExposureStatus = DRAVOLIOPublicAdapterExposureStatus.FriendOnlyPrototype AndAlso
                   [record].HasPublicAdapterContract Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        [record].ComponentId,
                        "AdapterExposure",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        [record].DisplayName & " is marked FriendOnlyPrototype but declares a public adapter contract."))
                End If

                ' IsNullOrWhiteSpace treats a summary made only of spaces as missing, so a record
                ' that needs a public adapter must carry real blocker text.
                If [record].RequiresPublicAdapterForProduction AndAlso
                   String.IsNullOrWhiteSpace([record].BlockerSummary) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        [record].ComponentId,
                        "AdapterBlockers",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        [record].DisplayName & " requires adapter blockers before production promotion."))
                End If
            Next

            Return findings
        End Function

        ''' <summary>
        ''' Unlike EvaluateFindings, this does not catch exceptions from CreateDefault, so they
        ''' reach the caller.
        ''' </summary>
        Friend Shared Function FindPolicy(componentId As String) As DRAVOLIOPublicAdapterPolicyRecord
            Dim manifest = DRAVOLIOPublicAdapterPolicyManifest.CreateDefault()
            If manifest Is Nothing Then Return Nothing
            Return manifest.FindById(componentId)
        End Function

    End Class

End Namespace
