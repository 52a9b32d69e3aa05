Option Strict On
Option Explicit On

Namespace Layout

    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionItem
    End Class

End Namespace
