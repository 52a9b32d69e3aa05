Option Strict On
Option Explicit On

Namespace Foundation

    ''' <summary>
    ''' The recent business/UI systems integration closure: its entries, the gate and evidence chain
    ''' and the facts it rests on. Null entries are dropped and names trimmed and de-duplicated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORecentBusinessUiIntegrationReport

        Friend Sub New(reportName As String,
                       reportId As String,
                       entries As IEnumerable(Of DRAVOLIORecentBusinessUiIntegrationEntry),
                       requiredGateNames As IEnumerable(Of String),
                       requiredEvidenceReportNames As IEnumerable(Of String),
                       architectureReady As Boolean,
                       foundationCommercialClosureReady As Boolean,
                       hasNoPublicApiExpansion As Boolean,
                       hasNoRuntimeBehaviorChange As Boolean,
                       hasNoVisualBehaviorChange As Boolean,
                       hasNoWrapperAdapterBridgePath As Boolean,
                       hasNoParallelPath As Boolean,
                       summary As String)
            Me.ReportName = If(reportName, String.Empty).Trim()
            Me.ReportId = If(reportId, String.Empty).Trim()
            Me.Entries = If(entries, Enumerable.Empty(Of DRAVOLIORecentBusinessUiIntegrationEntry)()).Where(Function(e) e IsNot Nothing).ToList().AsReadOnly()
            Me.RequiredGateNames = NormalizeList(requiredGateNames)
            Me.RequiredEvidenceReportNames = NormalizeList(requiredEvidenceReportNames)
            Me.HasNoPublicApiExpansion = hasNoPublicApiExpansion
            Me.HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            Me.HasNoVisualBehaviorChange = hasNoVisualBehaviorChange
            Me.HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            Me.HasNoParallelPath = hasNoParallelPath
            Me.Summary = If(summary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property ReportName As String
        Friend ReadOnly Property ReportId As String
        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORecentBusinessUiIntegrationEntry)
        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
        Friend ReadOnly Property RequiredEvidenceReportNames As IReadOnlyList(Of String)
        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean
        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
        Friend ReadOnly Property HasNoParallelPath As Boolean
        Friend ReadOnly Property Summary As String

        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As IReadOnlyList(Of String)
            Return If(values, Enumerable.Empty(Of String)()).Select(Function(v) If(v, String.Empty).Trim()).Where(Function(v) v.Length > 0).Distinct().ToList().AsReadOnly()
        End Function

    End Class

End Namespace
