' Virtualization governance closure result; Closed is zero, so an unset value reads Closed.
Namespace Virtualization

    Friend Enum DRAVOLIOVirtualizationGovernanceClosureStatus
        Closed
        BlockedByCommercialProof
        BlockedByConsumerBypass
        IncompleteGovernance
    End Enum

End Namespace
