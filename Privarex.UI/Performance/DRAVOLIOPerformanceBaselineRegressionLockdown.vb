Namespace Performance

    ''' <summary>
    ''' DataGridScroll is 0 here but 5 in DRAVOLIOPerformanceScenarioKind. Match these kinds by name, not
    ''' by value.
    ''' </summary>
    Friend Enum DRAVOLIOPerformanceBaselineBenchmarkKind
        DataGridScroll
        TileBoxSelection
        TileBoxScroll
        VirtualizationJump
        ThemeSwitch
    End Enum

    ''' <summary>
    ''' NotCompared is 0, so an unassigned status reads as not yet compared.
    ''' </summary>
    Friend Enum DRAVOLIOPerformanceBaselineRegressionStatus
        NotCompared
        WithinTolerance
        WarningRegression
        FailedRegression
        IncompleteEvidence
        MissingBaselineEntry
        MissingCurrentEntry
        IncompatibleScenarioMapping
    End Enum

End Namespace
