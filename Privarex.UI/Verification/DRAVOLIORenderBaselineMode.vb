' Whether a render check only compares, or also creates missing baselines; CompareOnly is zero.
Namespace Verification
    Friend Enum DRAVOLIORenderBaselineMode
        CompareOnly
        CreateMissing
    End Enum
End Namespace
