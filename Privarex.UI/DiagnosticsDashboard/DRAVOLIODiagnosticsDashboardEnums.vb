' Metric kinds and baseline awareness states for the diagnostics dashboard. They cover render
' timing, layout passes, invalidations, virtualization counts and baseline benchmark results.
Namespace DiagnosticsDashboard

    Friend Enum DRAVOLIODiagnosticsDashboardMetricKind
        RenderTime
        RenderStageTime
        LayoutPasses
        ElementCount
        SlowFrames
        InvalidationRequests
        VirtualizedItemCount
        VirtualizedRealizedCount
        VirtualizationRealizationRatio
        VirtualizationMeasurementCount
        VirtualizationMeasurementCacheRequests
        ''' <summary>
        ''' The BaselineBenchmark members split baseline results into readiness, entry count, ready
        ''' count, warning count and failed count.
        ''' </summary>
        BaselineBenchmarkReadiness
        BaselineBenchmarkEntryCount
        BaselineBenchmarkReadyEntryCount
        BaselineBenchmarkWarningCount
        BaselineBenchmarkFailedCount
    End Enum

    ''' <summary>
    ''' Unavailable is 0, so an unset awareness status reads as Unavailable.
    ''' </summary>
    Friend Enum DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus
        Unavailable
        Ready
        IncompleteCoverage
        WarningBaseline
        FailedBaseline
    End Enum

End Namespace
