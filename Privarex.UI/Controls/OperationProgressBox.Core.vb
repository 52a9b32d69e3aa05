' Lists operation progress box readiness outcomes: Ready at zero, four missing pieces, then two
' blockers.
Namespace Controls
    Friend Enum DRAVOLIOOperationProgressBoxReadinessStatus
        Ready
        MissingCompositionPolicy
        MissingPercentSyncPolicy
        MissingChildLayoutPolicy
        MissingSurfaceBoundary
        BlockedByProgressLifetimeOwner
        BlockedByActionOrCancelRoute
    End Enum
End Namespace
