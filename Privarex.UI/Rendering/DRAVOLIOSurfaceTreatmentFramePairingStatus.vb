' Frame pairing outcome: three planned pairings, a compatibility alias result, two blocking
' reasons, and Unknown at 0.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentFramePairingStatus
        Unknown
        PlannedPlatformDefaultFramePairing
        PlannedThemeTintedMaterialFramePairing
        PlannedIdentityPreservingMaterialFramePairing
        CompatibilityAliasUsesCanonicalFrame
        BlockedByMissingSurfaceFrameId
        BlockedByParallelFrameSystem
    End Enum

End Namespace
