Namespace Composition
    Friend Enum DRAVOLIOCompositionRuntimeStressFindingKind
        ScrollRecordRealization
        ScrollInputStormBoundedLookup
        ScrollOwnerCleanup
        RetainedScrollScalabilityPolicy
        RetainedScrollLayoutNodeBlock
        RefreshDiagnosticsEvidence
        LifecycleCleanupEvidence
    End Enum

    ''' <summary>
    ''' Repeats the three levels of DRAVOLIOLayoutDiagnosticSeverity but is a separate type.
    ''' </summary>
    Friend Enum DRAVOLIOCompositionRuntimeStressFindingSeverity
        Info
        Warning
        [Error]
    End Enum
End Namespace
