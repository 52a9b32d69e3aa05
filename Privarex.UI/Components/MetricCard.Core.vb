' Lists metric card readiness outcomes: Ready as zero, four blocking reasons, then
' IncompleteEvidence.
Namespace Components
    Friend Enum DRAVOLIOMetricCardReadinessStatus
        Ready
        BlockedByMetricStorageLeak
        BlockedByAnalyticsCollectionLeak
        BlockedByTelemetryRefreshLoop
        BlockedByChartEngineLeak
        IncompleteEvidence
    End Enum
End Namespace
