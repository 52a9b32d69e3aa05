' Names the product control runtime benchmarks and the outcomes of checking a benchmark against
' its baseline.
Namespace Performance

    Friend Enum DRAVOLIOProductControlRuntimeBenchmarkKind
        Unknown
        TreeGridLargeDataWindow
        PivotTableMatrixWindow
        KanbanBoardLargeBoardWindow
        AgendaViewSourceRangeWindow
        DashboardGridLargeLayoutWindow
        MasterDetailViewSourcePersistence
        AppLayoutPersistence
        SplitViewPersistence
    End Enum

    Friend Enum DRAVOLIOProductControlBenchmarkBaselineStatus
        ''' <summary>
        ''' Unknown is 0 in both enums, so an uninitialized benchmark kind or status reads as
        ''' Unknown rather than Passed.
        ''' </summary>
        Unknown
        Passed
        MissingBenchmark
        MissingThreshold
        MeasurementFailed
        IterationCountTooLow
        AverageElapsedExceeded
        MaximumElapsedExceeded
        MemoryDeltaExceeded
        InvalidThreshold
    End Enum

End Namespace
