' Declares performance scenario kinds, per-scenario verdicts and release certification outcomes.
Namespace Performance

    ''' <summary>
    ''' DataGridScroll is 5 here but 0 in DRAVOLIOPerformanceBaselineBenchmarkKind.
    ''' </summary>
    Friend Enum DRAVOLIOPerformanceScenarioKind
        Generic
        ''' <summary>
        ''' TileBoxSelection 1, TileBoxScroll 2, VirtualizationJump 8 and ThemeSwitch 11 compare
        ''' with 1, 2, 3 and 4 in the baseline benchmark kinds, so only the first two match by
        ''' value.
        ''' </summary>
        TileBoxSelection
        TileBoxScroll
        DropDownOpen
        ComboBoxScroll
        DataGridScroll
        TextInputTyping
        FileExplorerLoad
        VirtualizationJump
        TopBarMenuMorph
        MotionTransition
        ThemeSwitch
    End Enum

    Friend Enum DRAVOLIOPerformanceScenarioVerdict
        Pass
        Warning
        Fail
    End Enum

    Friend Enum DRAVOLIOPerformanceReleaseCertificationStatus
        ''' <summary>
        ''' IncompleteEvidence is 0, so a default-initialized status holds IncompleteEvidence rather
        ''' than a certified result.
        ''' </summary>
        IncompleteEvidence
        Certified
        CertifiedWithMonitoring
        BlockedByRegression
    End Enum

End Namespace
