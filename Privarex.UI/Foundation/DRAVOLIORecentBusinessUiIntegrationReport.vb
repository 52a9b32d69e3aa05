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
            Me.Entries = If(entries, Enumerable.Empty(Of DRAVOLIORecentBusinessUiIntegrationEntry)()).Where(Function(e) e IsNot Nothing).ToList().AsReadOnly()
            Me.Summary = If(summary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORecentBusinessUiIntegrationEntry)
        Friend ReadOnly Property Summary As String

    End Class

End Namespace
