' Scope boundary outcome: Unknown 0, scope locked 1, or one of three blocking reasons.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceTreatmentScopeBoundaryStatus
        Unknown
        SurfaceOnlyScopeLocked
        BlockedByInteractiveControlConsumer
        BlockedByInteractiveControlSurfaceTreatmentPath
        BlockedByParallelMaterialOrFramePath
    End Enum

End Namespace
