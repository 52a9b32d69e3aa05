Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Which low-risk consumers are aligned with the runtime surface visual route.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport

        ''' <summary>
        ''' The report's own copy of the statuses. It is never Nothing after construction.
        ''' </summary>
        Private ReadOnly _statuses As Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus)

        Friend Sub New(statuses As IDictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus))
            ' Nothing becomes an empty map. Otherwise the entries are copied, so the caller's
            ' dictionary can change without affecting the report.
            _statuses = If(statuses Is Nothing,
                           New Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus)(),
                           New Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus)(statuses))
        End Sub

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _statuses.Count
            End Get
        End Property

        Friend ReadOnly Property LowRiskAlignedCount As Integer
            Get
                ' Only the aligned route status counts. Example: 4 entries with 3 aligned and 1
                ' PlannedFramePairingOnly give 3, so ReadyForLowRiskFramePairingPlanning is False.
                Return _statuses.Values.Where(Function(s) s = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.AlignedLowRiskRuntimeSurfaceVisualRoute).Count()
            End Get
        End Property

        Friend ReadOnly Property ReadyForLowRiskFramePairingPlanning As Boolean
            Get
                ' An empty report is not ready, because 0 aligned equals 0 entries and the
                ' equality alone would pass.
                Return EntryCount > 0 AndAlso LowRiskAlignedCount = EntryCount
            End Get
        End Property

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
            Get
                ' All over an empty key set returns True, so an empty report counts as excluding
                ' interactive controls.
                Return _statuses.Keys.All(Function(k) DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(k))
            End Get
        End Property

        Friend Function ContainsConsumerKind(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return _statuses.ContainsKey(consumerKind)
        End Function

        ''' <summary>The consumer's status, or Unknown when it is not in the report.</summary>
        Friend Function StatusFor(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
            Dim status As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.Unknown
            ' The Boolean result of TryGetValue is discarded; the returned value comes from the
            ' ByRef argument.
            _statuses.TryGetValue(consumerKind, status)
            Return status
        End Function

    End Class

End Namespace
