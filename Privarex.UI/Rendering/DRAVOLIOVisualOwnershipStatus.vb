Namespace Rendering
    ''' <summary>
    ''' Ownership readiness status for visual FX migration slices.
    ''' </summary>
    Friend Enum DRAVOLIOVisualOwnershipStatus
        ''' <summary>
        ''' Unknown is member zero, so an unchecked slice never reads as Ready.
        ''' </summary>
        Unknown
        Ready
        BlockedBySurfaceAlignment
        BlockedByMissingDedicatedOwner
        BlockedByThemeRenderingLeak
        BlockedByParallelRoute
        BlockedByVisualRegressionRisk
    End Enum
End Namespace
