' Tracks remediation from NotRequired 0 through Verified 4, and commercial readiness, whose
' default value 0 is IncompleteEvidence.
Namespace Performance

    Friend Enum DRAVOLIOPerformanceTargetedRemediationStatus
        NotRequired
        Required
        Planned
        Applied
        Verified
    End Enum

    Friend Enum DRAVOLIOPerformanceCommercialReadinessStatus
        IncompleteEvidence
        Ready
        ReadyWithMonitoredRemediation
        BlockedByRegression
    End Enum

End Namespace
