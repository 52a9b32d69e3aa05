' Declares status and severity enums for certification and quality checks: proof scope status,
' quality gates, asset presence, coverage kind, and architecture closure or release readiness.
Namespace Certification
    ''' <summary>
    ''' Shares names with PrivarexUICertificationStatus but not numbers (Certified is 1 here and 0
    ''' there), so convert by name. NotRun is 0, so an unset scope reads as not run.
    ''' </summary>
    Friend Enum DRAVOLIOCertificationProofScopeStatus
        NotRun = 0
        Certified = 1
        CertifiedWithMonitoring = 2
        Blocked = 3
    End Enum

    Friend Enum DRAVOLIODeadPathClosureFindingSeverity
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum

    Friend Enum DRAVOLIOQualityAssetPresenceStatus
        Verified = 0
        MissingAssets = 1
    End Enum

    ''' <summary>
    ''' Unclassified is 0, so a component with no coverage kind set reads as unclassified.
    ''' </summary>
    Friend Enum DRAVOLIOQualityComponentCoverageKind
        Unclassified = 0
        DirectRenderScenario = 1
        FamilyRenderScenario = 2
        AtomicContractProof = 3
        SizeLayoutContractProof = 4
        SurfaceMaterialProof = 5
        InteractionStateProof = 6
        SystemInventoryProof = 7
        OutOfScopeWithReason = 8
    End Enum

    ''' <summary>
    ''' Passed is 0, so a default gate status reads as passed. The same holds for Verified in asset
    ''' presence, Closed in closure status and Ready in release readiness.
    ''' </summary>
    Friend Enum DRAVOLIOQualityGateStatus
        Passed = 0
        PassedWithWarnings = 1
        Failed = 2
        Skipped = 3
    End Enum

    ''' <summary>
    ''' Unlike DRAVOLIOCertificationProofScopeStatus, where 0 is NotRun, here 0 is Certified, so an
    ''' unset value reads as certified.
    ''' </summary>
    Friend Enum PrivarexUICertificationStatus
        Certified = 0
        CertifiedWithMonitoring = 1
        Blocked = 2
        IncompleteGovernance = 3
        EvidenceDeclared = 4
        SourceCertifiedOnly = 5
    End Enum

    Friend Enum PrivarexUIFinalArchitectureClosureStatus
        Closed = 0
        ClosedWithMonitoring = 1
        BlockedByVisualSurface = 2
        BlockedBySystemBoundaryDrift = 3
        BlockedByEvidenceExecutionPath = 4
        BlockedByPublicApiOrDemoLeak = 5
        IncompleteGovernance = 6
    End Enum

    Friend Enum PrivarexUISdkReleaseReadinessStatus
        Ready = 0
        ReadyWithMonitoring = 1
        BlockedByPublicContractDrift = 2
        BlockedByPackagingContract = 3
        BlockedByConsumerBoundary = 4
        IncompleteGovernance = 5
    End Enum
End Namespace
