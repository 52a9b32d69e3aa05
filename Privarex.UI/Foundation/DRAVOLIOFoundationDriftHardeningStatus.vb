' Drift hardening outcomes: Closed at 0, one of four drift kinds, or Incomplete.
Namespace Foundation

    Friend Enum DRAVOLIOFoundationDriftHardeningStatus
        Closed
        PublicApiDrift
        ExceptionAuditDrift
        DocumentationDrift
        GateDrift
        Incomplete
    End Enum

End Namespace
