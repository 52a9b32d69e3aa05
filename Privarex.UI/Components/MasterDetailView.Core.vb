' Declares the master-detail content state, Normal by default, and its readiness outcomes: Ready
' as zero, IncompleteEvidence, or one of six blocking leaks.
Namespace Components
    Friend Enum DRAVOLIOMasterDetailContentStateKind
        Normal
        Empty
        Faulted
    End Enum

    Friend Enum DRAVOLIOMasterDetailViewReadinessStatus
        Ready
        IncompleteEvidence
        BlockedByDataBindingLeak
        BlockedByObjectInspectorLeak
        BlockedByStorageLeak
        BlockedByProviderLeak
        BlockedByRouterLeak
        BlockedByMouseFocusRingLeak
    End Enum
End Namespace
