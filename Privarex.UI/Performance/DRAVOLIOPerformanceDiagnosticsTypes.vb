' Classifies performance diagnostics findings by the area checked and by severity, where Info is
' 0, Warning 1 and Error 2.
Namespace Performance

    Friend Enum DRAVOLIOPerformanceDiagnosticsFindingKind
        BudgetContract
        SnapshotSanity
        DashboardAvailabilityTruth
        DashboardOwnerProvidedFacts
        ConsumerRefreshCounters
        VirtualizationSnapshotBridge
        ReleaseCertificationChain
    End Enum

    Friend Enum DRAVOLIOPerformanceDiagnosticsFindingSeverity
        Info
        Warning
        [Error]
    End Enum

End Namespace
