' Lists pagination readiness outcomes, Ready at zero, then three missing policies and two
' blockers.
Namespace Components
    Friend Enum DRAVOLIOPaginationReadinessStatus
        Ready
        MissingNavigationPolicy
        MissingBoundaryPolicy
        MissingRtlPolicy
        BlockedByDataPagerAdapter
        BlockedByVirtualizationOwner
    End Enum
End Namespace
