' Lists navigation rail readiness outcomes: Ready as zero, IncompleteEvidence, or one of six
' blocking leaks.
Namespace Components
    Friend Enum DRAVOLIONavigationRailReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByAppRouterLeak
        BlockedByPageHostOwnershipLeak
        BlockedByDrawerReplacementLeak
        BlockedByContentHostingLeak
        BlockedByNativeMenuLeak
        BlockedByMouseFocusRingLeak
    End Enum
End Namespace
