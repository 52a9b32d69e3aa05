Option Strict On
Option Explicit On

Namespace Layout

    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionReport
    End Class

End Namespace
