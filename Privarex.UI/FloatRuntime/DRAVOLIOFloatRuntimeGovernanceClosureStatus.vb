' Governance closure outcomes for the float runtime. Closed is 0, so it is the unset default.
Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatRuntimeGovernanceClosureStatus
        Closed
        BlockedByDescriptorRegistry
        BlockedByLifecyclePolicy
        BlockedByPresentationGovernance
        IncompleteGovernance
    End Enum

End Namespace
