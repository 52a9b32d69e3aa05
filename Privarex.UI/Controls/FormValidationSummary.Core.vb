' Declares the validation summary's public interaction mode, Passive by default, and readiness
' outcomes: Ready, IncompleteEvidence, or six blocking leaks.
Namespace Controls
    Public Enum DRAVOLIOFormValidationSummaryInteractionMode
        Passive
        Navigable
    End Enum

    Friend Enum DRAVOLIOFormValidationSummaryReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByRuleExecutionLeak
        BlockedByBindingEngineLeak
        BlockedBySubmitOrchestrationLeak
        BlockedByStorageLeak
        BlockedByNativeValidationHostLeak
        BlockedByMouseFocusRingLeak
    End Enum
End Namespace
