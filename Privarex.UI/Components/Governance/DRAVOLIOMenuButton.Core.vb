' Lists the menu button readiness outcomes: Ready as the zero default, or one of five blocking
' reasons.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    Friend Enum DRAVOLIOMenuButtonReadinessStatus
        Ready
        BlockedByMissingChromePolicy
        BlockedByMissingShellRootOwnership
        BlockedByMissingKeyboardMenuActivation
        BlockedByMissingMenuMutationClose
        BlockedByParallelPopupPath
    End Enum
End Namespace
