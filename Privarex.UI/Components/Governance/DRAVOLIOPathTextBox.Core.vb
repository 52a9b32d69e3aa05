' Lists the path text box readiness outcomes: Ready as the zero default, or one of seven blocking
' reasons.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    Friend Enum DRAVOLIOPathTextBoxReadinessStatus
        Ready
        BlockedByMissingPathPolicy
        BlockedByMissingTextInputBaseRoute
        BlockedByMissingDravolioIconRoute
        BlockedByMissingBrowseHandoffBoundary
        BlockedByNativeTextBoxRoute
        BlockedByParallelPathService
        BlockedByPublicApiLeak
    End Enum
End Namespace
