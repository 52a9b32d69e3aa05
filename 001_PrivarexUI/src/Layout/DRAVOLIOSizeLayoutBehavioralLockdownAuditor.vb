Option Strict On
Option Explicit On

Namespace Layout

    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownAuditor
    End Class

End Namespace
