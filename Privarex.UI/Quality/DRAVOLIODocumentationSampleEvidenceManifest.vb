' Records where each product control's documentation, sample and shared evidence pack live, and
' checks that the manifest covers the expected set of controls. Each record normalizes its inputs
' once in its constructor, so its validity and boundary properties only test the stored strings.
' The manifest copies the records it is given, dropping nulls, and answers lookups by trimmed,
' case-insensitive id. CreateDefault builds the eight known controls through CreateRecord, which
' derives every path from one slug and adds fixed boundary texts.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace Quality
    ''' <summary>
    ''' Holds one control's documentation entry. All fields are fixed after construction and are
    ''' never Nothing, because null inputs become empty strings.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODocumentationSampleEvidenceRecord
        Private Const DocumentationPrefix As String = "docs/"
        Private Const MarkdownExtension As String = ".md"

        ''' <summary>
        ''' Text fields are trimmed, and the three paths also have backslashes turned into forward
        ''' slashes. An input of " docs\product\x.md " is stored as "docs/product/x.md" and can then
        ''' pass the prefix check in IsStructurallyValid.
        ''' </summary>
        Friend Sub New(componentId As String,
                       displayName As String,
                       documentationPath As String,
                       samplePath As String,
                       evidencePath As String,
                       stageBoundary As String,
                       sampleBoundary As String,
                       evidenceSummary As String)
            _ComponentId = If(componentId, String.Empty).Trim()
            _DisplayName = If(displayName, String.Empty).Trim()
            _DocumentationPath = NormalizePath(documentationPath)
            _SamplePath = NormalizePath(samplePath)
            _EvidencePath = NormalizePath(evidencePath)
            _StageBoundary = If(stageBoundary, String.Empty).Trim()
            _SampleBoundary = If(sampleBoundary, String.Empty).Trim()
            _EvidenceSummary = If(evidenceSummary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property ComponentId As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property DocumentationPath As String
        Friend ReadOnly Property SamplePath As String
        Friend ReadOnly Property EvidencePath As String
        Friend ReadOnly Property StageBoundary As String
        Friend ReadOnly Property SampleBoundary As String
        Friend ReadOnly Property EvidenceSummary As String

        ''' <summary>
        ''' True only when the five text fields are non-empty after trimming and each path sits
        ''' under docs/ and ends in .md, both compared ignoring case. "Docs/Examples/A.MD" passes,
        ''' while "docs/a.txt" or "examples/a.md" fails, and a whitespace-only display name counts
        ''' as empty.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                Return ComponentId.Length > 0 AndAlso
                       DisplayName.Length > 0 AndAlso
                       DocumentationPath.StartsWith(DocumentationPrefix, StringComparison.OrdinalIgnoreCase) AndAlso
                       DocumentationPath.EndsWith(MarkdownExtension, StringComparison.OrdinalIgnoreCase) AndAlso
                       SamplePath.StartsWith(DocumentationPrefix, StringComparison.OrdinalIgnoreCase) AndAlso
                       SamplePath.EndsWith(MarkdownExtension, StringComparison.OrdinalIgnoreCase) AndAlso
                       EvidencePath.StartsWith(DocumentationPrefix, StringComparison.OrdinalIgnoreCase) AndAlso
                       EvidencePath.EndsWith(MarkdownExtension, StringComparison.OrdinalIgnoreCase) AndAlso
                       StageBoundary.Length > 0 AndAlso
                       SampleBoundary.Length > 0 AndAlso
                       EvidenceSummary.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Both words may appear anywhere in StageBoundary and in either case. Both stage texts
        ''' that CreateRecord can choose contain "CompactPreview" and "ProductionReady", so default
        ''' records return True whichever text they get.
        ''' </summary>
        Friend ReadOnly Property DeclaresCompactPreviewBoundary As Boolean
            Get
                Return StageBoundary.IndexOf("CompactPreview", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       StageBoundary.IndexOf("Production", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' This is a substring match, not a word match. The fixed sample text from CreateRecord
        ''' contains both "Public" and "Friend", so every default record returns True.
        ''' </summary>
        Friend ReadOnly Property DeclaresPublicSampleBoundary As Boolean
            Get
                Return SampleBoundary.IndexOf("Public", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       SampleBoundary.IndexOf("Friend", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' CreateRecord appends a suffix containing both "benchmark" and "evidence pack" to every
        ''' summary, so default records satisfy this whatever their control-specific text says.
        ''' </summary>
        Friend ReadOnly Property DeclaresEvidencePackBoundary As Boolean
            Get
                Return EvidenceSummary.IndexOf("evidence", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       EvidenceSummary.IndexOf("benchmark", StringComparison.OrdinalIgnoreCase) >= 0
            End Get
        End Property

        ''' <summary>
        ''' Null becomes empty, surrounding spaces are dropped and backslashes become "/", so paths
        ''' compare the same whichever separator a caller used.
        ''' </summary>
        Private Shared Function NormalizePath(value As String) As String
            Return If(value, String.Empty).Trim().Replace("\"c, "/"c)
        End Function
    End Class

    ''' <summary>
    ''' Read-only set of evidence records, with lookup by component id and an exact coverage test
    ''' for the expected product controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODocumentationSampleEvidenceManifest
        ''' <summary>
        ''' Coverage demands exactly this many records, so an extra or missing record fails
        ''' HasExpectedProductControlCoverage even when every named id is present.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8
        Private ReadOnly _records As IReadOnlyList(Of DRAVOLIODocumentationSampleEvidenceRecord)

        ''' <summary>
        ''' A Nothing sequence yields an empty manifest, and Nothing entries are skipped. The
        ''' remaining records keep the order they were given in, since nothing here sorts them.
        ''' Copying into an array before wrapping means later changes to the caller's list do not
        ''' show through Records.
        ''' </summary>
        Private Sub New(records As IEnumerable(Of DRAVOLIODocumentationSampleEvidenceRecord))
            Dim sorted As New List(Of DRAVOLIODocumentationSampleEvidenceRecord)()
            If records IsNot Nothing Then
                For Each record In records
                    If record IsNot Nothing Then
                        sorted.Add(record)
                    End If
                Next
            End If

            _records = New ReadOnlyCollection(Of DRAVOLIODocumentationSampleEvidenceRecord)(sorted.ToArray())
        End Sub

        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIODocumentationSampleEvidenceRecord)
            Get
                Return _records
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>
        ''' Requires the count to equal eight and each listed id to be found. With exactly eight
        ''' records, a duplicate id means one listed id is missing, so duplicates fail this check,
        ''' and a ninth record fails on count alone.
        ''' </summary>
        Friend ReadOnly Property HasExpectedProductControlCoverage As Boolean
            Get
                Return Count = ExpectedProductControlCount AndAlso
                       FindById("treegrid") IsNot Nothing AndAlso
                       FindById("pivottable") IsNot Nothing AndAlso
                       FindById("kanban") IsNot Nothing AndAlso
                       FindById("agenda") IsNot Nothing AndAlso
                       FindById("dashboardgrid") IsNot Nothing AndAlso
                       FindById("masterdetail") IsNot Nothing AndAlso
                       FindById("applayout") IsNot Nothing AndAlso
                       FindById("splitview") IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Trims the requested id and compares ignoring case, so " TreeGrid " finds the "treegrid"
        ''' record. A null or blank id returns Nothing without scanning. The scan is linear and
        ''' returns the first match, so with duplicate ids the later records are never returned.
        ''' </summary>
        Friend Function FindById(componentId As String) As DRAVOLIODocumentationSampleEvidenceRecord
            Dim id = If(componentId, String.Empty).Trim()
            If id.Length = 0 Then
                Return Nothing
            End If

            For Each record In _records
                If record IsNot Nothing AndAlso
                   String.Equals(record.ComponentId, id, StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Each default record passes the same string as id and slug, so the id also names its
        ''' documentation files.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIODocumentationSampleEvidenceManifest
            Dim records As New List(Of DRAVOLIODocumentationSampleEvidenceRecord) From {
                CreateRecord("treegrid", "TreeGrid", "treegrid", "ProductionReady TreeGrid evidence: hierarchical source projection, sort/filter/edit contracts, bounded row-window proof, Friend-only source write-back adapter, incremental source-update proof, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("pivottable", "PivotTable", "pivottable", "ProductionReady PivotTable evidence: pivot source projection, aggregation, drilldown/export snapshot, bounded matrix-window proof, deterministic multi-level grouping policy, in-memory export writer policy, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("kanban", "KanbanBoard", "kanban", "ProductionReady Kanban evidence: source projection, reorder/persistence, bounded drop rules, rejected-drop feedback, intentional source-detach write-back policy, bounded large-board window proof, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("agenda", "AgendaView", "agenda", "ProductionReady AgendaView evidence: overlap layout, day/week/month range views, source/range windowing, recurrence/time-zone visual boundary policy, Friend-only event move/resize contracts, public adapter non-exposure, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("dashboardgrid", "DashboardGrid", "dashboardgrid", "ProductionReady dashboard layout evidence: widget layout persistence, reorder/resize, bounded widget-window proof, hosted-widget lifecycle, provider-refresh state, provider adapter non-exposure, keyboard/a11y resize thresholds, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("masterdetail", "MasterDetailView", "masterdetail", "ProductionReady master/detail evidence: source projection, selected-key retention, snapshot/restore, detail-host lifecycle, empty/error state foundation, bounded item-window proof, routing/public-adapter boundary, adapter non-exposure, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("applayout", "AppLayout", "applayout", "ProductionReady application-slot layout evidence: snapshot/restore, child-slot lifecycle, routing/page boundary, responsive host-adoption sample, benchmark baseline/threshold, and release-freeze closure"),
                CreateRecord("splitview", "SplitView", "splitview", "ProductionReady split-surface evidence: ratio/collapse snapshot/restore, pane-host lifecycle, keyboard splitter, shell boundary, host-adoption sample, benchmark baseline/threshold, and release-freeze closure")
            }

            Return New DRAVOLIODocumentationSampleEvidenceManifest(records)
        End Function

        ''' <summary>
        ''' Derives both per-control paths from the slug: slug "kanban" gives
        ''' "docs/product/product-controls/kanban.md" and
        ''' "docs/examples/product-controls/kanban-sample.md", while all records share one
        ''' evidence-pack path. The stage text depends on IsPromotedProductionControl, the sample
        ''' text is fixed, and the summary gets a fixed suffix after "; ".
        ''' </summary>
        Private Shared Function CreateRecord(componentId As String,
                                             displayName As String,
                                             slug As String,
                                             evidenceSummary As String) As DRAVOLIODocumentationSampleEvidenceRecord
            Return New DRAVOLIODocumentationSampleEvidenceRecord(componentId,
                                                            displayName,
                                                            "docs/product/product-controls/" & slug & ".md",
                                                            "docs/examples/product-controls/" & slug & "-sample.md",
                                                            "docs/quality-proof/product-controls-evidence-pack.md",
                                                            If(IsPromotedProductionControl(componentId), "Documented as explicitly promoted ProductionReady after all control-specific gaps for TreeGrid/PivotTable/KanbanBoard/AgendaView/DashboardGrid/MasterDetailView/AppLayout/SplitView are closed; no governed product-size controls remain in CompactPreview.", "Documented as CompactPreview with explicit blockers before ProductionReady marketing."),
                                                            "Public add gateway sample only; Friend/internal source, window, and proof APIs remain excluded from consumer samples.",
                                                            evidenceSummary & "; measured runtime benchmark and baseline/threshold policy remain governed by the quality evidence pack.")
        End Function

        ''' <summary>
        ''' Matches the eight default ids ignoring case, so every record from CreateDefault receives
        ''' the promoted stage text. The argument is compared untrimmed, so " kanban " gets the
        ''' CompactPreview text even though the record stores the trimmed id.
        ''' </summary>
        Private Shared Function IsPromotedProductionControl(componentId As String) As Boolean
            Return String.Equals(componentId, "treegrid", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "pivottable", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "kanban", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "agenda", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "dashboardgrid", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "masterdetail", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "applayout", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(componentId, "splitview", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
