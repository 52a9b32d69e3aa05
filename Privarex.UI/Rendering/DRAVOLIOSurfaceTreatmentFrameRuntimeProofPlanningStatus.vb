' Planning outcome for a frame runtime proof: planned, blocked for one of three reasons, or
' incomplete evidence, with Unknown at 0.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus
        Unknown
        PlannedLowRiskFrameRuntimeProof
        BlockedByFramePairingEvidence
        BlockedByRuntimeAlignmentEvidence
        BlockedByFrameOverrideMismatch
        IncompleteEvidence
    End Enum

End Namespace
