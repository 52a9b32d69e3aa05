' Lists menu bar readiness outcomes, with Ready as zero.
Namespace Components
    Friend Enum DRAVOLIOMenuBarReadinessStatus
        Ready
        BlockedByMissingDropDownRoute
        BlockedByParallelMenuPath
        BlockedByPublicApiDrift
        IncompleteEvidence
    End Enum
End Namespace
