' Lists expander readiness outcomes: Ready at zero, then four findings.
Namespace Controls
    Friend Enum DRAVOLIOExpanderReadinessStatus
        Ready
        MissingDisclosurePolicy
        MissingKeyboardPolicy
        MissingRtlHeaderPolicy
        BoundaryViolation
    End Enum
End Namespace
