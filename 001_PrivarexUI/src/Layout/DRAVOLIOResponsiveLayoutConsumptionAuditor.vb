Option Strict On
Option Explicit On

Namespace Layout

    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionAuditor
    End Class

End Namespace
