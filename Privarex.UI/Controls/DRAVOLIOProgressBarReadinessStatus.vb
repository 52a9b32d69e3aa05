' Lists the results a progress bar readiness check can report. Ready is 0, so it is the default of
' an unset value.
Namespace Controls

    Friend Enum DRAVOLIOProgressBarReadinessStatus
        Ready
        MissingValuePolicy
        MissingStateTonePolicy
        MissingLabelPlacementPolicy
        MissingSurfaceMaterialBoundary
        BlockedByAnimationClockRoute
        BlockedByParallelProgressRoute
    End Enum

End Namespace
