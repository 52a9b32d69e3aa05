' Records surface treatment ownership and whether consumer proofs agree, and both enums put
' Unknown at 0.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentOwnershipStatus
        Unknown
        SurfaceVisualOwned
        DocumentedLegacyPainterSurface
        CurrentVisualCaptureRequired
        BlockedByParallelPath
    End Enum

    Friend Enum DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus
        ''' <summary>
        ''' Aligned is 1; every later member names the drift that blocks alignment.
        ''' </summary>
        Unknown
        Aligned
        BlockedByOwnershipInventoryDrift
        BlockedByCurrentVisualCaptureDrift
        BlockedByRuntimeAlignmentDrift
        BlockedByRuntimeSurfaceVisualApplicationDrift
        BlockedByFrameRuntimeProofDrift
        BlockedBySurfaceOnlyScopeDrift
    End Enum

End Namespace
