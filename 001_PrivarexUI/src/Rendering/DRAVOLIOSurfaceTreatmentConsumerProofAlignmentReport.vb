Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The final consumer/proof alignment: the expected catalog counts, the counts each stage
    ''' reported, each stage's readiness and the cross-stage checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport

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
            Me.Title = If(title, String.Empty)
            Me.ExpectedInventoryCount = expectedInventoryCount
            Me.ExpectedCaptureCount = expectedCaptureCount
            Me.ExpectedRuntimeCount = expectedRuntimeCount
            Me.ExpectedRuntimeSurfaceVisualCount = expectedRuntimeSurfaceVisualCount
            Me.ExpectedFrameProofConsumerCount = expectedFrameProofConsumerCount
            Me.ExpectedProfileCount = expectedProfileCount
            Me.ExpectedFrameProofPlanCount = expectedFrameProofPlanCount
            Me.InventoryCount = inventoryCount
            Me.CaptureCount = captureCount
            Me.RuntimeCount = runtimeCount
            Me.RuntimeSurfaceVisualCount = runtimeSurfaceVisualCount
            Me.FrameProofPlanCount = frameProofPlanCount
            Me.InventoryReady = inventoryReady
            Me.CaptureReady = captureReady
            Me.RuntimeReady = runtimeReady
            Me.RuntimeSurfaceVisualReady = runtimeSurfaceVisualReady
            Me.FrameProofReady = frameProofReady
            Me.ScopeReady = scopeReady
            Me.ConsumerCountsAligned = consumerCountsAligned
            Me.InteractiveControlsExcluded = interactiveControlsExcluded
            Me.NoParallelPath = noParallelPath
        End Sub

        Friend ReadOnly Property Title As String
        Friend ReadOnly Property ExpectedInventoryCount As Integer
        Friend ReadOnly Property ExpectedCaptureCount As Integer
        Friend ReadOnly Property ExpectedRuntimeCount As Integer
        Friend ReadOnly Property ExpectedRuntimeSurfaceVisualCount As Integer
        Friend ReadOnly Property ExpectedFrameProofConsumerCount As Integer
        Friend ReadOnly Property ExpectedProfileCount As Integer
        Friend ReadOnly Property ExpectedFrameProofPlanCount As Integer
        Friend ReadOnly Property InventoryCount As Integer
        Friend ReadOnly Property CaptureCount As Integer
        Friend ReadOnly Property RuntimeCount As Integer
        Friend ReadOnly Property RuntimeSurfaceVisualCount As Integer
        Friend ReadOnly Property FrameProofPlanCount As Integer
        Friend ReadOnly Property InventoryReady As Boolean
        Friend ReadOnly Property CaptureReady As Boolean
        Friend ReadOnly Property RuntimeReady As Boolean
        Friend ReadOnly Property RuntimeSurfaceVisualReady As Boolean
        Friend ReadOnly Property FrameProofReady As Boolean
        Friend ReadOnly Property ScopeReady As Boolean
        Friend ReadOnly Property ConsumerCountsAligned As Boolean
        Friend ReadOnly Property InteractiveControlsExcluded As Boolean
        Friend ReadOnly Property NoParallelPath As Boolean

    End Class

End Namespace
