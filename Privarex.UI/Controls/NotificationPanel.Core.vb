' Lists notification panel readiness outcomes: Ready at zero, three missing pieces, then two
' blockers.
Namespace Controls
    Friend Enum DRAVOLIONotificationPanelReadinessStatus
        Ready
        MissingContentPolicy
        MissingReadStateBoundary
        MissingRtlPolicy
        BlockedByNotificationService
        BlockedByVirtualizationOwner
    End Enum
End Namespace
