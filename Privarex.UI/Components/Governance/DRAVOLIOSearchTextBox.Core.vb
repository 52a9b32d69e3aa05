' Lists the search text box readiness outcomes: Ready as the zero default, or one of seven
' blocking reasons.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    Friend Enum DRAVOLIOSearchTextBoxReadinessStatus
        Ready
        BlockedByMissingSearchPolicy
        BlockedByMissingTextInputBaseRoute
        BlockedByMissingSuggestionFloatRoute
        BlockedByMissingSearchBoxSystemRoute
        BlockedByParallelSearchPath
        BlockedByNativeTextBoxRoute
        BlockedByPublicApiLeak
    End Enum
End Namespace
