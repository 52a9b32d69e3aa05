Option Strict On
Option Explicit On

Namespace Layout

    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureAudit
    End Class

End Namespace
