' Lists loading skeleton readiness outcomes: Ready at zero, then four findings.
Namespace Controls
    Friend Enum DRAVOLIOLoadingSkeletonReadinessStatus
        Ready
        MissingVisualPolicy
        MissingVariantGeometryPolicy
        MissingReducedMotionPolicy
        BlockedByClockOrProgressRoute
    End Enum
End Namespace
