' Lists property grid readiness; Unknown is zero, so Ready is one.
Namespace Components
    Friend Enum DRAVOLIOPropertyGridReadinessStatus
        Unknown
        Ready
        MissingFoundation
        MissingRenderer
        MissingControlRoute
        BlockedByParallelPath
    End Enum
End Namespace
