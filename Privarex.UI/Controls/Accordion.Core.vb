' Lists accordion readiness outcomes: Ready at zero, then four findings.
Namespace Controls
    Friend Enum DRAVOLIOAccordionReadinessStatus
        Ready
        MissingSectionPolicy
        MissingSingleOpenPolicy
        MissingExpanderReuse
        BoundaryViolation
    End Enum
End Namespace
