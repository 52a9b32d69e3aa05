' Lists empty state readiness outcomes: Ready at zero, then four findings.
Namespace Controls
    Friend Enum DRAVOLIOEmptyStateReadinessStatus
        Ready
        MissingContentPolicy
        MissingIllustrationPolicy
        MissingWrappingPolicy
        BlockedByParallelEmptyStateRoute
    End Enum
End Namespace
