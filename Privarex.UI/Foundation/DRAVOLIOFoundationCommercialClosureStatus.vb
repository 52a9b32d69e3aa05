' Foundation commercial closure outcomes: Closed at 0, one of five blocking areas, or incomplete
' evidence.
Namespace Foundation

    Friend Enum DRAVOLIOFoundationCommercialClosureStatus
        Closed
        BlockedByInventory
        BlockedByLifecycle
        BlockedByDiagnosticsOrRegression
        BlockedByCompatibility
        BlockedByDrift
        IncompleteEvidence
    End Enum

End Namespace
