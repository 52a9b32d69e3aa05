' Coverage state for each element, explicitly numbered; Unclassified, zero, is the default.
Namespace Verification
Friend Enum DRAVOLIORenderVerificationElementCoverageState
    Unclassified = 0
    Matched = 1
    VisualReview = 2
    Changed = 3
    Invalid = 4
    MissingSnapshot = 5
    ContractProof = 6
End Enum
End Namespace
