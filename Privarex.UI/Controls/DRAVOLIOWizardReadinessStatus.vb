' Outcomes of a wizard readiness check. Ready is 0, so it is the unset default.
Namespace Controls

    Friend Enum DRAVOLIOWizardReadinessStatus
        Ready
        MissingOfficialStepperComposition
        MissingFocusScopeBoundary
        PublicWizardPageLeak
        BoundaryViolation
    End Enum

End Namespace
