Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Which consumers have their current visual captured as a low-risk surface visual default.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport

        ''' <summary>
        ''' The report's own copy of the statuses, keyed by consumer. It is never Nothing after
        ''' construction.
        ''' </summary>
        Private ReadOnly _statuses As Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus)

        Friend Sub New(statuses As IDictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus))
            ' Nothing becomes an empty map. Otherwise the entries are copied, so later changes to
            ' the caller's dictionary do not reach the report.
            _statuses = If(statuses Is Nothing,
                           New Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus)(),
                           New Dictionary(Of DRAVOLIOSurfaceTreatmentConsumerKind, DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus)(statuses))
        End Sub

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _statuses.Count
            End Get
        End Property

        ''' <summary>
        ''' Both captured variants count and every other status does not. Example: 3 entries with 2
        ''' captured and 1 BlockedLegacyPainterRequiresCapture give 2.
        ''' </summary>
        Friend ReadOnly Property LowRiskCapturedCount As Integer
            Get
                Return _statuses.Values.Where(Function(s) s = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefault OrElse
                                                          s = DRAVOLIOSurfaceTreatmentCurrentVisualCaptureStatus.CapturedLowRiskSurfaceVisualDefaultWithFrameStrengthCoverage).Count()
            End Get
        End Property

        ''' <summary>
        ''' An empty report is not ready, because 0 captured equals 0 entries and the equality alone
        ''' would pass. With 3 entries and 2 captured the result is False.
        ''' </summary>
        Friend ReadOnly Property ReadyForLowRiskRuntimeAlignmentPlanning As Boolean
            Get
                Return EntryCount > 0 AndAlso LowRiskCapturedCount = EntryCount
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

    End Class

End Namespace
