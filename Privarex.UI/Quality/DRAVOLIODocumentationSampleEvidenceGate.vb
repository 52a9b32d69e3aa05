Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Diagnostics

Namespace Quality
    ''' <summary>
    ''' Checks the documentation manifest against the product-controls commercial readiness matrix.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODocumentationSampleEvidenceGate
        ''' <summary>
        ''' The constructor is private and every member is Shared, so the gate is only used through
        ''' its Shared functions and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns True only when EvaluateFindings produces no findings at all. Each call rebuilds
        ''' the manifest and the matrix, so a caller needing both the result and the details should
        ''' call EvaluateFindings once and check Count itself.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        ''' <summary>
        ''' Findings are gathered in a fixed order: build failure, missing manifest, coverage, then
        ''' per-record checks for null, duplicate id, structure, the three boundary declarations and
        ''' finally the matrix record or stage. Every finding added here has Error severity, so any
        ''' entry at all fails the gate.
        ''' </summary>
        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            ' Returned as an IReadOnlyList, and an empty list is what Passes treats as success.
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            Dim manifest As DRAVOLIODocumentationSampleEvidenceManifest = Nothing
            Dim matrix As DRAVOLIOCommercialReadinessMatrix = Nothing
            ' Both are built in one Try, so a matrix failure is also reported as the Build finding
            ' and no record checks run.
            Try
                manifest = DRAVOLIODocumentationSampleEvidenceManifest.CreateDefault()
                matrix = DRAVOLIOCommercialReadinessMatrixBuilder.BuildProductControlsMatrix()
            Catch ex As Exception
                ' The exception goes to the diagnostics silencer under this gate's label and is
                ' replaced by a single Build finding, so callers never receive the exception
                ' itself.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIODocumentationSampleEvidenceGate.CreateDefault")
                findings.Add(New DRAVOLIOCommercialReadinessFinding("documentation-samples", "Build", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Documentation/sample evidence manifest could not be built."))
                ' Only the Build finding is returned, and no coverage or record checks run.
                Return findings
            End Try

            ' CreateDefault can hand back Nothing without throwing. That case gets its own
            ' Manifest finding and stops here, because every later step reads from the manifest.
            If manifest Is Nothing Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("documentation-samples", "Manifest", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Documentation/sample evidence manifest is missing."))
                Return findings
            End If

            ' Does not return early, so the per-record checks still run and every problem is
            ' listed in one pass.
            If Not manifest.HasExpectedProductControlCoverage Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding("documentation-samples", "Coverage", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Documentation/sample evidence must cover exactly the eight product controls."))
            End If

            ' The first record with an id is accepted, and each later repeat adds one DuplicateId
            ' finding. For example, three records sharing an id give two findings.
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each record In manifest.Records
                If record Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding("documentation-samples", "Record", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Documentation/sample evidence manifest contains a null record."))
                    ' A null record is skipped after its finding, because every later check reads
                    ' its members.
                    Continue For
                End If

                ' Compared without case, matching the manifest's FindById.
                If Not ids.Add(record.ComponentId) Then
                    ' The repeated record is still checked below, so it can collect more findings
                    ' under the same id.
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "DuplicateId", DRAVOLIOCommercialReadinessFindingSeverity.Error, "Documentation/sample evidence id is duplicated."))
                End If

                ' The checks that follow are independent, so one record can collect up to six
                ' findings: duplicate, structure, three boundaries, and one matrix finding.
                If Not record.IsStructurallyValid Then
                    ' Messages name the record by DisplayName, while the finding itself is keyed
                    ' by ComponentId.
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "Structure", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " documentation/sample evidence record is structurally invalid."))
                End If

                If Not record.DeclaresCompactPreviewBoundary Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "StageBoundary", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " documentation must explicitly preserve the CompactPreview / ProductionReady boundary."))
                End If

                If Not record.DeclaresPublicSampleBoundary Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "SampleBoundary", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " sample documentation must keep public examples separate from Friend/internal proof APIs."))
                End If

                If Not record.DeclaresEvidencePackBoundary Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "EvidenceBoundary", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " evidence pack must state that measured benchmarks remain separate."))
                End If

                ' If the matrix is Nothing, every record gets a MatrixRecord finding instead of a
                ' null reference.
                Dim matrixRecord As DRAVOLIOCommercialReadinessRecord = If(matrix Is Nothing, Nothing, matrix.FindById(record.ComponentId))
                ' A missing matrix record and a disallowed stage are handled as If and ElseIf, so
                ' each record gets at most one matrix-related finding.
                If matrixRecord Is Nothing Then
                    ' Any stage other than these two fails, even when the control is otherwise
                    ' fully documented.
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "MatrixRecord", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " has documentation evidence but no commercial readiness matrix record."))
                ElseIf matrixRecord.Stage <> DRAVOLIOCommercialReadinessStage.CompactPreview AndAlso
                       matrixRecord.Stage <> DRAVOLIOCommercialReadinessStage.ProductionReady Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(record.ComponentId, "MatrixStage", DRAVOLIOCommercialReadinessFindingSeverity.Error, record.DisplayName & " documentation pack supports only governed CompactPreview or explicitly promoted ProductionReady controls."))
                End If
            Next

            ' The list holds findings in record order, with the coverage finding, when present,
            ' ahead of all record findings.
            Return findings
        End Function
    End Class
End Namespace
