' Decides whether the data grid's commercial runtime readiness can be reported as closed, and
' records the facts behind that decision. CreateFromReadinessReport computes a status once through
' ResolveStatus, which checks the readiness report, then render verification coverage, then the
' virtualization consumer catalog. It pairs that status with fixed lists of gate names, evidence
' reports, ownership contracts and state keys, which the constructor trims and deduplicates into
' read-only collections. The computed properties re-run the runtime checks on every read, and
' IsClosed needs both the stored Closed status and a passing chain. A manifest built as Closed
' therefore stops reporting closed if those shared checks later return different results.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Privarex.UI.Virtualization

Namespace Components

''' <summary>
''' Represents final governance facts that close DRAVOLIODataGrid commercial runtime readiness.
''' This manifest does not claim product perfection and does not expand public API.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridCommercialRuntimeClosureManifest
    ''' <summary>
    ''' Each list is the normalized copy built in the constructor: trimmed, with blank entries and
    ''' repeats removed, in first-occurrence order.
    ''' </summary>
    Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
    Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
    Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
    Private ReadOnly _commercialStateKeys As IReadOnlyList(Of String)

    Friend Sub New(
        status As DRAVOLIODataGridCommercialRuntimeClosureStatus,
        readinessReport As DRAVOLIODataGridReadinessReport,
        closureName As String,
        closureId As String,
        requiredGateNames As IEnumerable(Of String),
        evidenceReportNames As IEnumerable(Of String),
        ownershipContracts As IEnumerable(Of String),
        commercialStateKeys As IEnumerable(Of String),
        summary As String)

        Me.Status = status
        Me.ReadinessReport = readinessReport
        ' Text values are trimmed and Nothing becomes an empty string, which
        ' HasCompleteCommercialRuntimeChain then treats as missing.
        Me.ClosureName = NormalizeText(closureName)
        Me.ClosureId = NormalizeText(closureId)
        ' NormalizeList returns a fresh List, so wrapping it in a ReadOnlyCollection leaves no
        ' outside reference that could change the stored values.
        _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
        _evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
        _ownershipContracts = New ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
        _commercialStateKeys = New ReadOnlyCollection(Of String)(NormalizeList(commercialStateKeys))
        Me.Summary = NormalizeText(summary)
    End Sub

    Friend ReadOnly Property Status As DRAVOLIODataGridCommercialRuntimeClosureStatus
    Friend ReadOnly Property ReadinessReport As DRAVOLIODataGridReadinessReport
    Friend ReadOnly Property ClosureName As String
    Friend ReadOnly Property ClosureId As String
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

    Friend ReadOnly Property CommercialStateKeys As IReadOnlyList(Of String)
        Get
            Return _commercialStateKeys
        End Get
    End Property

    ''' <summary>
    ''' Requires a report that is ready and has at least one column. ResolveStatus does not test
    ''' ColumnCount, so a ready report with zero columns gets status Closed from the factory but
    ''' fails this check, and IsClosed is then False.
    ''' </summary>
    Friend ReadOnly Property HasRuntimeReadiness As Boolean
        Get
            Return ReadinessReport IsNot Nothing AndAlso
                   ReadinessReport.ReadyForCommercialFoundation AndAlso
                   ReadinessReport.ColumnCount > 0 AndAlso
                   ReadinessReport.RowCount >= 0 AndAlso
                   ReadinessReport.VisibleRowCount >= 0
        End Get
    End Property

    ''' <summary>
    ''' Both thresholds are 12. The catalog must report at least 12 lockdown states, and this
    ''' manifest must hold at least 12 distinct state keys; the factory supplies 14.
    ''' </summary>
    Friend ReadOnly Property HasRenderVerificationCommercialCoverage As Boolean
        Get
            Return DRAVOLIODataGridRenderVerificationCatalogContribution.HasCommercialLockdownCoverage() AndAlso
                   DRAVOLIODataGridRenderVerificationCatalogContribution.CommercialLockdownStateCount >= 12 AndAlso
                   CommercialStateKeys.Count >= 12
        End Get
    End Property

    ''' <summary>
    ''' Queries the consumer catalog on every read instead of using a result stored at construction.
    ''' </summary>
    Friend ReadOnly Property HasSharedVirtualizationOwnership As Boolean
        Get
            Return ResolveSharedVirtualizationOwnership()
        End Get
    End Property

    ''' <summary>
    ''' Every condition must hold. With the factory's lists, the counts are 1 gate name after
    ''' deduplication, 23 evidence report names against a minimum of 20, and 23 ownership contracts
    ''' against 18. The factory also always supplies a non-blank name and id, so for a factory-built
    ''' manifest the result rests on the three runtime checks.
    ''' </summary>
    Friend ReadOnly Property HasCompleteCommercialRuntimeChain As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                   Not String.IsNullOrWhiteSpace(ClosureId) AndAlso
                   RequiredGateNames.Count >= 1 AndAlso
                   EvidenceReportNames.Count >= 20 AndAlso
                   OwnershipContracts.Count >= 18 AndAlso
                   HasRuntimeReadiness AndAlso
                   HasRenderVerificationCommercialCoverage AndAlso
                   HasSharedVirtualizationOwnership
        End Get
    End Property

    Friend ReadOnly Property IsClosed As Boolean
        Get
            ' Needs both the status chosen at construction and a chain that passes now. A manifest
            ' constructed directly with status Closed but empty lists is not closed.
            Return Status = DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed AndAlso HasCompleteCommercialRuntimeChain
        End Get
    End Property

    Friend ReadOnly Property HasClosureBlocker As Boolean
        Get
            ' The exact negation of IsClosed by De Morgan's law, so exactly one of IsClosed and
            ' HasClosureBlocker is True.
            Return Status <> DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed OrElse Not HasCompleteCommercialRuntimeChain
        End Get
    End Property

    ''' <summary>
    ''' The status is resolved before the summary, so the summary text always matches it. A blank or
    ''' Nothing closureName falls back to the default name, and any other name is trimmed.
    ''' </summary>
    Friend Shared Function CreateFromReadinessReport(
        readinessReport As DRAVOLIODataGridReadinessReport,
        closureName As String) As DRAVOLIODataGridCommercialRuntimeClosureManifest

        Dim status = ResolveStatus(readinessReport)
        Dim resolvedName = If(String.IsNullOrWhiteSpace(closureName),
                              "DRAVOLIODataGrid Commercial Runtime Readiness Final Closure",
                              closureName.Trim())

        Return New DRAVOLIODataGridCommercialRuntimeClosureManifest(
            status,
            readinessReport,
            resolvedName,
            "DRAVOLIO-DATAGRID-COMMERCIAL-RUNTIME-CLOSURE-2026-06-19",
            CreateRequiredGateNames(),
            CreateEvidenceReportNames(),
            CreateOwnershipContracts(),
            CreateCommercialStateKeys(),
            ResolveSummary(status))
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and the first failure decides the status. A Nothing report
    ''' gives IncompleteGovernance, followed by the readiness, render verification coverage and
    ''' virtualization ownership checks. For a report that is not ready while coverage is also
    ''' missing, the result is BlockedByRuntimeReadiness, and coverage is never checked.
    ''' </summary>
    Private Shared Function ResolveStatus(readinessReport As DRAVOLIODataGridReadinessReport) As DRAVOLIODataGridCommercialRuntimeClosureStatus
        If readinessReport Is Nothing Then
            Return DRAVOLIODataGridCommercialRuntimeClosureStatus.IncompleteGovernance
        End If

        If Not readinessReport.ReadyForCommercialFoundation Then
            Return DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByRuntimeReadiness
        End If

        If Not DRAVOLIODataGridRenderVerificationCatalogContribution.HasCommercialLockdownCoverage() OrElse
           DRAVOLIODataGridRenderVerificationCatalogContribution.CommercialLockdownStateCount < 12 Then
            Return DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVerificationCoverage
        End If

        If Not ResolveSharedVirtualizationOwnership() Then
            Return DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVirtualizationOwnership
        End If

        Return DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed
    End Function

    ''' <summary>
    ''' Returns True only if the catalog holds at least one binding that meets every listed
    ''' condition at once. An empty or Nothing catalog yields False, and a binding that matches all
    ''' but one flag does not count.
    ''' </summary>
    Private Shared Function ResolveSharedVirtualizationOwnership() As Boolean
        Dim consumers = DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers()
        If consumers Is Nothing OrElse consumers.Count = 0 Then
            Return False
        End If

        Return consumers.Any(Function(binding)
                                 ' Id is compared ordinally, so case matters. ConsumerType must be
                                 ' exactly DRAVOLIODataGrid, so a registration for a derived type does
                                 ' not match.
                                 Return binding IsNot Nothing AndAlso
                                        String.Equals(binding.Id, "DRAVOLIODataGrid", StringComparison.Ordinal) AndAlso
                                        binding.ConsumerType Is GetType(DRAVOLIODataGrid) AndAlso
                                        binding.Kind = DRAVOLIOVirtualizationConsumerKind.TabularDataGrid AndAlso
                                        binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso
                                        binding.ConsumesSharedController AndAlso
                                        binding.ScrollRemainsConsumerOwned AndAlso
                                        binding.LayoutRemainsConsumerOwned AndAlso
                                        binding.SelectionRemainsConsumerOwned AndAlso
                                        binding.RequiresAutoInvalidationCoordinator AndAlso
                                        binding.RequiresConsumerBoundaryAudit
                             End Function)
    End Function

    ''' <summary>
    ''' Maps each status to a fixed message. IncompleteGovernance and any status value not listed
    ''' fall to Case Else.
    ''' </summary>
    Private Shared Function ResolveSummary(status As DRAVOLIODataGridCommercialRuntimeClosureStatus) As String
        Select Case status
            Case DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed
                Return "DRAVOLIODataGrid commercial runtime readiness is closed: runtime readiness, real RenderVerification coverage, shared Virtualization ownership, and DataView/DataGrid responsibility boundaries are governed."
            Case DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByRuntimeReadiness
                Return "DRAVOLIODataGrid closure is blocked because the DataGrid readiness report is not ready for commercial foundation."
            Case DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVerificationCoverage
                Return "DRAVOLIODataGrid closure is blocked because the commercial RenderVerification scenario matrix is incomplete."
            Case DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVirtualizationOwnership
                Return "DRAVOLIODataGrid closure is blocked because shared Virtualization ownership is not registered as an active DataGrid consumer."
            Case Else
                Return "DRAVOLIODataGrid closure is incomplete because one or more governance facts are missing."
        End Select
    End Function

    ''' <summary>
    ''' Every entry here is the same path, so NormalizeList in the constructor reduces the stored
    ''' RequiredGateNames to one entry, which still meets the Count &gt;= 1 check in
    ''' HasCompleteCommercialRuntimeChain.
    ''' </summary>
    Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
        Return New ReadOnlyCollection(Of String)(New List(Of String) From {
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1",
            "tools/quality/Run-PrivarexUIQuality.ps1"
        })
    End Function

    ''' <summary>
    ''' 23 distinct names, above the minimum of 20 checked by HasCompleteCommercialRuntimeChain;
    ''' removing four or more would make that chain fail.
    ''' </summary>
    Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
        Return New ReadOnlyCollection(Of String)(New List(Of String) From {
            "DRAVOLIO_DATAGRID_DATAVIEW_PHASE3_FOUNDATION.md",
            "DRAVOLIO_DATAGRID_PREMIUM_FOUNDATION_PASS1.md",
            "DRAVOLIO_DATAGRID_COLUMN_MODEL_TYPED_SORT_PASS2.md",
            "DRAVOLIO_DATAGRID_INTERACTION_UPGRADE_PASS3.md",
            "DRAVOLIO_DATAGRID_INLINE_EDITING_PASS4.md",
            "DRAVOLIO_DATAGRID_HORIZONTAL_VIEWPORT_PASS5.md",
            "DRAVOLIO_DATAGRID_EDITING_VALIDATION_PASS6.md",
            "DRAVOLIO_DATAGRID_FILTER_SEARCH_PASS7.md",
            "DRAVOLIO_DATAGRID_COLUMN_UX_PASS8.md",
            "DRAVOLIO_DATAGRID_CELL_ROW_VISUAL_STATES_PASS9.md",
            "DRAVOLIO_DATAGRID_PERFORMANCE_VIRTUALIZATION_PASS10.md",
            "DRAVOLIO_DATAGRID_RENDER_VERIFICATION_COMMERCIAL_LOCKDOWN_PASS11.md",
            "DRAVOLIO_DATAGRID_COLUMN_MENU_FILTER_SURFACE_PASS12.md",
            "DRAVOLIO_DATAGRID_PINNED_COLUMNS_PASS13.md",
            "DRAVOLIO_DATAGRID_SUMMARY_FOOTER_PASS14.md",
            "DRAVOLIO_DATAGRID_PREMIUM_PRODUCT_PROOF_PASS15.md",
            "DRAVOLIO_DATAGRID_CLIPBOARD_EXPORT_PROFILES_PASS16.md",
            "DRAVOLIO_DATAGRID_SUMMARY_SNAPSHOT_LOCKDOWN_PASS17.md",
            "DRAVOLIO_DATAVIEW_PROJECTION_BATCHING_LOCKDOWN_PASS18.md",
            "DRAVOLIO_DATAGRID_COLUMN_VIRTUALIZATION_LOCKDOWN_PASS19.md",
            "DRAVOLIO_DATAGRID_SURFACE_FAMILY_LOCKDOWN_2026_06_18.md",
            "DRAVOLIO_DATAGRID_ADVANCED_FOUNDATION_2026_06_21.md",
            "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_READINESS_FINAL_CLOSURE_2026_06_19.md"
        })
    End Function

    ''' <summary>
    ''' 23 distinct type names against the minimum of 18 in HasCompleteCommercialRuntimeChain, so up
    ''' to five could be removed before that check fails.
    ''' </summary>
    Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
        Return New ReadOnlyCollection(Of String)(New List(Of String) From {
            "DRAVOLIODataGrid",
            "DRAVOLIODataView",
            "DRAVOLIODataGridColumn",
            "DRAVOLIODataGridRow",
            "DRAVOLIODataGridReadinessGate",
            "DRAVOLIODataGridReadinessReport",
            "DRAVOLIODataGridVirtualizationCoordinator",
            "DRAVOLIOVirtualizationConsumerCatalog",
            "DRAVOLIOVirtualizedItemsController",
            "DRAVOLIODataGridColumnLayoutEngine",
            "DRAVOLIODataGridColumnViewportCache",
            "DRAVOLIODataGridColumnRealizationPlan",
            "DRAVOLIODataGridHorizontalViewport",
            "DRAVOLIODataGridPinnedColumnPolicy",
            "DRAVOLIODataGridRenderer",
            "DRAVOLIODataGridCellEditSession",
            "DRAVOLIODataGridSummarySnapshot",
            "DRAVOLIODataGridSummaryCache",
            "DRAVOLIODataViewProjectionIndex",
            "DRAVOLIODataViewGroupingBuilder",
            "DRAVOLIODataViewGroupingSnapshot",
            "DRAVOLIODataGridRenderVerificationCatalogContribution",
            "DRAVOLIODataGridCommercialRuntimeClosureManifest"
        })
    End Function

    ''' <summary>
    ''' 14 distinct keys. HasRenderVerificationCommercialCoverage needs at least 12, so removing
    ''' three or more would make it fail.
    ''' </summary>
    Private Shared Function CreateCommercialStateKeys() As IReadOnlyList(Of String)
        Return New ReadOnlyCollection(Of String)(New List(Of String) From {
            "default-selection",
            "filtered",
            "sorted",
            "column-ux",
            "visual-states",
            "large-virtualized",
            "inline-edit-validation",
            "wide-columns",
            "pinned-columns",
            "summary-footer",
            "premium-product-proof",
            "empty-no-matches",
            "commercial-matrix",
            "advanced-grouping-column-chooser-export"
        })
    End Function

    ''' <summary>
    ''' Used by the constructor for single values and by NormalizeList for each item: Nothing
    ''' becomes an empty string, then leading and trailing white space is removed.
    ''' </summary>
    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Keeps the input order, skips entries that are empty after trimming, and skips repeats using
    ''' case-sensitive string equality. For example, " a ", "a", "A", "" becomes "a", "A". A Nothing
    ''' sequence gives an empty list.
    ''' </summary>
    Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()

        If values Is Nothing Then
            Return result
        End If

        For Each item In values
            Dim normalized = NormalizeText(item)
            If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                result.Add(normalized)
            End If
        Next

        Return result
    End Function
End Class

End Namespace
