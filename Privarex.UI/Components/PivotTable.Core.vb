' Lists pivot table readiness outcomes: Ready as zero, IncompleteEvidence, or one of six blocking
' leaks.
Namespace Components
    Friend Enum DRAVOLIOPivotTableReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByDatabaseLeak
        BlockedByQueryEngineLeak
        BlockedByExcelEngineLeak
        BlockedByOlapEngineLeak
        BlockedByExternalProviderLeak
        BlockedByDataGridWrapperLeak
    End Enum
End Namespace
