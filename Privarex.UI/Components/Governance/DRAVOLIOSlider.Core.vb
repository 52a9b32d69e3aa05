' Lists slider readiness outcomes: Ready as zero, or one of four blocking reasons.
Namespace Components.Governance
    Friend Enum DRAVOLIOSliderReadinessStatus
        Ready
        BlockedByMissingArchitectureRegistration
        BlockedByParallelRangeOrBindingPath
        BlockedByRunnerOrNativeWrapperPath
        BlockedByMissingRangePolicy
    End Enum
End Namespace
