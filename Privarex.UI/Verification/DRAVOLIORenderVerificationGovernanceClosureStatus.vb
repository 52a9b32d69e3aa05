' Governance closure result with explicit values; Closed is zero, so an unset value reads Closed.
Namespace Verification
Friend Enum DRAVOLIORenderVerificationGovernanceClosureStatus
    Closed = 0
    BlockedBySceneRegistry = 1
    BlockedByEvidencePolicy = 2
    IncompleteGovernance = 3
End Enum
End Namespace
