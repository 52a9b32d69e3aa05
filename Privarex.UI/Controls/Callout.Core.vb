' Declares the public callout placement, Auto by default, and the Friend readiness outcomes with
' Ready at zero.
Namespace Controls
    Public Enum DRAVOLIOCalloutPlacement
        Auto
        Top
        Bottom
        Left
        Right
    End Enum

    Friend Enum DRAVOLIOCalloutReadinessStatus
        Ready
        MissingVisualPolicy
        MissingArrowPlacementPolicy
        MissingRtlTextPolicy
        MissingActionBoundary
        BlockedByDuplicatePopoverRoute
    End Enum
End Namespace
