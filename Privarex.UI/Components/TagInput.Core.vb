' Lists tag input readiness outcomes, Ready at zero, then five missing or parallel-path findings.
Namespace Components
    Friend Enum DRAVOLIOTagInputReadinessStatus
        Ready
        MissingPremiumChrome
        MissingKeyboardRoute
        ParallelSuggestionOrFilterPathDetected
        MissingInlineEntryPolicy
        MissingCapacityPolicy
    End Enum
End Namespace
