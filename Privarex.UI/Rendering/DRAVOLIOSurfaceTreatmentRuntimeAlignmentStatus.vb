' Runtime alignment outcome, with Unknown at 0 and one aligned, one planned and one blocked
' result.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
        Unknown
        AlignedLowRiskRuntimeSurfaceVisualRoute
        PlannedFramePairingOnly
        BlockedByIncompleteResolver
    End Enum

End Namespace
