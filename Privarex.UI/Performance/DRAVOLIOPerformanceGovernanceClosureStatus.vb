' Outcome of performance governance closure; Closed is 0, so a default value reads as Closed.
Namespace Performance

    Friend Enum DRAVOLIOPerformanceGovernanceClosureStatus
        Closed
        ClosedWithMonitoring
        BlockedByReleaseCertification
        IncompleteGovernance
    End Enum

End Namespace
