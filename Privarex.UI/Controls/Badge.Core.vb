' Lists badge readiness outcomes: Ready at zero, then four findings.
Namespace Controls
    Friend Enum DRAVOLIOBadgeReadinessStatus
        Ready
        MissingVisualPolicy
        MissingToneMatrix
        MissingOverflowPolicy
        BlockedByParallelBadgeRoute
    End Enum
End Namespace
