' Outcomes of a side panel readiness check. Ready is 0, so it is the unset default.
Namespace Controls

    Friend Enum DRAVOLIOSidePanelReadinessStatus
        Ready
        MissingSurfacePolicy
        MissingContentSlotPolicy
        MissingCloseAffordancePolicy
        BoundaryViolation
    End Enum

End Namespace
