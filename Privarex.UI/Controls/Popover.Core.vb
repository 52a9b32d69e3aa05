' Lists popover readiness outcomes: Ready at zero, four missing policies or boundaries, then two
' blockers.
Namespace Controls
    Friend Enum DRAVOLIOPopoverReadinessStatus
        Ready
        MissingPlacementPolicy
        MissingCollisionPolicy
        MissingKeyboardDismissBoundary
        MissingFocusScopeBoundary
        BlockedByParallelOverlayService
        BlockedByPublicFloatRuntimeLeak
    End Enum
End Namespace
