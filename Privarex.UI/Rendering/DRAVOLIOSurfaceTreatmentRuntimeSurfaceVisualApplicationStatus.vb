' Whether runtime surface visual material selection may apply: Unknown 0, ready 1, or one of three
' blocking reasons.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationStatus
        Unknown
        ReadyForSurfaceVisualMaterialSelection
        BlockedByUnsupportedConsumer
        BlockedByIncompleteResolver
        BlockedByInteractiveControlScope
    End Enum

End Namespace
