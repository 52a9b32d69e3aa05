' Declares the public drawer side, Left by default, and the drawer readiness outcomes with Ready
' at zero.
Namespace Controls
    Public Enum DRAVOLIODrawerSide
        Left
        Right
    End Enum

    Friend Enum DRAVOLIODrawerReadinessStatus
        Ready
        MissingFloatPolicy
        MissingFloatRuntimeRoute
        MissingSideWidthPolicy
        BoundaryViolation
    End Enum
End Namespace
