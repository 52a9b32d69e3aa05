' Kinds of gap that a render verification coverage check reports; MissingCaptureScene is zero.
Namespace Verification
    Friend Enum DRAVOLIORenderVerificationCoverageFindingKind
        MissingCaptureScene
        OrphanCaptureScene
        UnusedTarget
        UnmappedComponentCoverage
        MissingCatalogScenario
    End Enum
End Namespace
