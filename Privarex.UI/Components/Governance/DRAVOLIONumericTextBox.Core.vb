' Lists the numeric text box readiness outcomes: Ready as the zero default, or one of seven
' blocking reasons.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    Friend Enum DRAVOLIONumericTextBoxReadinessStatus
        Ready
        BlockedByMissingNumericPolicy
        BlockedByMissingInputBaseRoute
        BlockedByMissingCultureParsing
        BlockedByMissingKeyboardStepPolicy
        BlockedByNativeTextBoxRoute
        BlockedByParallelNumericParser
        BlockedByPublicApiLeak
    End Enum
End Namespace
