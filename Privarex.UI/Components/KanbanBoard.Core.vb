' Lists kanban board readiness outcomes: Ready as zero, IncompleteEvidence, or one of six named
' leaks.
Namespace Components
    Friend Enum DRAVOLIOKanbanBoardReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByTaskPersistenceLeak
        BlockedByWorkflowEngineLeak
        BlockedByRemoteProviderLeak
        BlockedByOsDragDropRuntimeLeak
        BlockedByBackgroundSyncLeak
        BlockedByDataGridOrListViewWrapperLeak
    End Enum
End Namespace
