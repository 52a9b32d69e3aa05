' Inventory outcomes: Complete at 0, one of four missing pieces, or Incomplete.
Namespace Foundation

    Friend Enum DRAVOLIOFoundationSystemInventoryStatus
        Complete
        MissingFoundationGate
        MissingEvidenceReport
        MissingCommercialProtection
        MissingHarnessProtection
        Incomplete
    End Enum

End Namespace
