' Closure finding severities with explicit values 0 to 2, with Info lowest.
Namespace Verification
Friend Enum DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
