' Result of an advanced search box readiness check: Ready, at value zero, or one named missing
' route, or a detected parallel search path.
Namespace SearchBoxSystem
    Friend Enum DRAVOLIOSearchBoxAdvancedReadinessStatus
        Ready
        MissingSuggestionRoute
        MissingRecentSearchRoute
        MissingFilterRoute
        MissingDataGridRoute
        MissingBindingRoute
        ParallelSearchPathDetected
    End Enum
End Namespace
