Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The final consumer/proof alignment: the expected catalog counts, the counts each stage
    ''' reported, each stage's readiness and the cross-stage checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport

        ''' <summary>
        ''' The expected catalog counts come first, then the counts the stages reported, then the
        ''' readiness flags and the cross-stage checks. Many adjacent parameters share the Integer
        ''' or Boolean type, so swapping two of them still compiles. Passing them by name guards
        ''' against that.
        ''' </summary>
        Friend Sub New(title As String,
                       status As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus,
                       expectedInventoryCount As Integer,
                       expectedCaptureCount As Integer,
                       expectedRuntimeCount As Integer,
                       expectedRuntimeSurfaceVisualCount As Integer,
                       expectedFrameProofConsumerCount As Integer,
                       expectedProfileCount As Integer,
                       expectedFrameProofPlanCount As Integer,
                       inventoryCount As Integer,
                       captureCount As Integer,
                       runtimeCount As Integer,
                       runtimeSurfaceVisualCount As Integer,
                       frameProofPlanCount As Integer,
                       inventoryReady As Boolean,
                       captureReady As Boolean,
                       runtimeReady As Boolean,
                       runtimeSurfaceVisualReady As Boolean,
                       frameProofReady As Boolean,
                       scopeReady As Boolean,
                       consumerCountsAligned As Boolean,
                       interactiveControlsExcluded As Boolean,
                       noParallelPath As Boolean)
            ' A Nothing title is stored as an empty string, so Title never returns Nothing and
            ' callers can format or compare it without a null check.
            Me.Title = If(title, String.Empty)
        End Sub

        ''' <summary>
        ''' Set once in the constructor. It is read-only, so a built report keeps its title.
        ''' </summary>
        Friend ReadOnly Property Title As String

    End Class

End Namespace
