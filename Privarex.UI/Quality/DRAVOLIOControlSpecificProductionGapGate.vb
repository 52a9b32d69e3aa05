' Cross-checks the control production-gap manifest against the product-controls commercial
' readiness matrix and reports each mismatch as an Error finding. EvaluateFindings builds both
' inputs itself, logs and converts any construction exception into a finding, then checks manifest
' records against the matrix and matrix records against the manifest. Passes succeeds only when
' that list is empty, while AreProductionGapsClosedFor answers one component's closure question
' from a freshly built default manifest. No state is kept between calls, so every call rebuilds
' its inputs.
Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Diagnostics

Namespace Quality
    ''' <summary>
    ''' The private constructor blocks instances, so all access goes through the shared members.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOControlSpecificProductionGapGate
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The whole evaluation runs again on each call, and any single finding fails the gate.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return EvaluateFindings().Count = 0
        End Function

        Friend Shared Function AreProductionGapsClosedFor(componentId As String) As Boolean
            Try
                ' A new default manifest is built on every call instead of reusing one.
                Return DRAVOLIOControlProductionGapManifest.CreateDefault().AllGapsClosedFor(componentId)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOControlSpecificProductionGapGate.AreProductionGapsClosedFor",
                    "AreProductionGapsClosedFor")
                ' A failure to build or query the manifest answers False, so the component is
                ' treated as not closed.
                Return False
            End Try
        End Function

        Friend Shared Function EvaluateFindings() As IReadOnlyList(Of DRAVOLIOCommercialReadinessFinding)
            Dim findings As New List(Of DRAVOLIOCommercialReadinessFinding)()
            ' Both stay Nothing when construction throws, which later checks use to tell success
            ' from failure.
            Dim matrix As DRAVOLIOCommercialReadinessMatrix = Nothing
            Dim manifest As DRAVOLIOControlProductionGapManifest = Nothing

            Try
                ' A matrix failure is not fatal: manifest checks still run, but every matrix
                ' cross-check is skipped because matrix stays Nothing.
                matrix = DRAVOLIOCommercialReadinessMatrixBuilder.BuildProductControlsMatrix()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOControlSpecificProductionGapGate.BuildMatrix",
                    "EvaluateFindings")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "production-gaps",
                    "Matrix",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Commercial readiness matrix could not be built for production-gap validation."))
            End Try

            Try
                manifest = DRAVOLIOControlProductionGapManifest.CreateDefault()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOControlSpecificProductionGapGate.CreateManifest",
                    "EvaluateFindings")
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "production-gaps",
                    "Manifest",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Control-specific production-gap manifest could not be built."))
            End Try

            ' Nothing else can be checked without a manifest, so only the one or two construction
            ' findings are returned.
            If manifest Is Nothing Then
                Return findings
            End If

            If Not manifest.HasExpectedProductControlCoverage Then
                findings.Add(New DRAVOLIOCommercialReadinessFinding(
                    "production-gaps",
                    "Coverage",
                    DRAVOLIOCommercialReadinessFindingSeverity.Error,
                    "Control-specific production gaps must cover exactly the eight product controls and keep explicit open blockers while controls are CompactPreview."))
            End If

            ' Ids are compared ignoring case, so "GAP-1" and "gap-1" count as the same gap.
            Dim seenGapIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each record As DRAVOLIOControlProductionGapRecord In manifest.Records
                ' A null record is reported and skipped because every later check reads its
                ' members.
                If record Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        "production-gaps",
                        "Record",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "Control-specific production-gap manifest contains a null record."))
                    Continue For
                End If

                ' HashSet.Add returns False on a repeat, so three records sharing an id give two
                ' findings, and the repeats are still checked below.
                If Not seenGapIds.Add(record.GapId) Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        record.ComponentId,
                        "DuplicateGap",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        "Production gap id is duplicated: " & record.GapId))
                End If

                If Not record.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        record.ComponentId,
                        "GapStructure",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        record.ComponentName & " production gap is structurally invalid: " & record.GapId))
                End If

                ' A gap marked closed must also carry an evidence key.
                If record.IsClosed AndAlso Not record.HasClosureEvidence Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        record.ComponentId,
                        "GapEvidence",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        record.ComponentName & " has a closed production gap without an evidence key: " & record.GapId))
                End If

                ' Each gap must point at a component the matrix knows, which can be checked only
                ' when the matrix was built.
                If matrix IsNot Nothing AndAlso matrix.FindById(record.ComponentId) Is Nothing Then
                    findings.Add(New DRAVOLIOCommercialReadinessFinding(
                        record.ComponentId,
                        "MatrixRecord",
                        DRAVOLIOCommercialReadinessFindingSeverity.Error,
                        record.ComponentName & " has production gaps but no commercial readiness matrix record."))
                End If
            Next

            ' The reverse check: every matrix record must own at least one gap record in the
            ' manifest.
            If matrix IsNot Nothing Then
                For Each readinessRecord As DRAVOLIOCommercialReadinessRecord In matrix.Records
                    If readinessRecord Is Nothing Then
                        Continue For
                    End If

                    ' The stage checks are skipped for a component with no gaps, since its gap
                    ' coverage is already reported.
                    If manifest.FindByComponent(readinessRecord.Id).Count = 0 Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                            readinessRecord.Id,
                            "GapCoverage",
                            DRAVOLIOCommercialReadinessFindingSeverity.Error,
                            readinessRecord.DisplayName & " has no control-specific production-gap records."))
                        Continue For
                    End If

                    ' A CompactPreview control must keep at least one open gap.
                    If readinessRecord.Stage = DRAVOLIOCommercialReadinessStage.CompactPreview AndAlso
                       Not manifest.HasOpenGapFor(readinessRecord.Id) Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                            readinessRecord.Id,
                            "PreviewGapBoundary",
                            DRAVOLIOCommercialReadinessFindingSeverity.Error,
                            readinessRecord.DisplayName & " is CompactPreview but has no open control-specific production gap."))
                    End If

                    ' A ProductionReady control needs every one of its gaps closed, and other
                    ' stages get neither stage check.
                    If readinessRecord.Stage = DRAVOLIOCommercialReadinessStage.ProductionReady AndAlso
                       Not manifest.AllGapsClosedFor(readinessRecord.Id) Then
                        findings.Add(New DRAVOLIOCommercialReadinessFinding(
                            readinessRecord.Id,
                            "ProductionGapClosure",
                            DRAVOLIOCommercialReadinessFindingSeverity.Error,
                            readinessRecord.DisplayName & " cannot be ProductionReady until all control-specific production gaps are closed with evidence."))
                    End If
                Next
            End If

            ' Findings come out in evaluation order: construction, coverage, per-gap checks, then
            ' per-matrix-record checks.
            Return findings
        End Function

    End Class
End Namespace
