' Declares top bar readiness outcomes and the public window commands; Ready and None are the zero
' defaults.
Namespace Components
    Friend Enum DRAVOLIOTopBarReadinessStatus
        Ready
        MissingChromePolicy
        MissingMenuFloatRoute
        MissingNativeBoundary
        BoundaryViolation
    End Enum

    Public Enum DRAVOLIOTopBarWindowCommand
        None
        Minimize
        ToggleMaximizeRestore
        CloseWindow
    End Enum
End Namespace
