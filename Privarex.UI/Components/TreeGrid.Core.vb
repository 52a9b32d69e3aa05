' Lists tree grid readiness outcomes: Ready as zero, IncompleteEvidence, or one of five blocking
' leaks.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components
#Region " CORE TYPES "

    Friend Enum DRAVOLIOTreeGridReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByStorageLeak
        BlockedByExternalProviderLeak
        BlockedByBindingEngineLeak
        BlockedByWrapperLeak
        BlockedByVirtualizationEngineLeak
    End Enum


#End Region

End Namespace
