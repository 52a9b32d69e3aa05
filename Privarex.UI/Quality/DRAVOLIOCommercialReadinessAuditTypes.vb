' Classifies production gaps by category and status, lists the requirements for production
' promotion, and names evidence certification kinds and finding severities.
Namespace Quality

    Friend Enum DRAVOLIOControlProductionGapCategory
        ''' <summary>
        ''' Unknown holds 0 in the gap category, gap status and promotion requirement enums, so a
        ''' default value never names a real category, status or requirement.
        ''' </summary>
        Unknown
        DataBinding
        Hosting
        Interaction
        Accessibility
        Performance
        Export
        Routing
        Scheduling
        Documentation
    End Enum

    Friend Enum DRAVOLIOControlProductionGapStatus
        Unknown
        Planned
        InProgress
        Blocked
        Closed
    End Enum

    Friend Enum DRAVOLIOProductionPromotionRequirement
        Unknown
        ArchitectureRegistration
        PublicAddGateway
        RelationCoverage
        DedicatedRenderCoverage
        DataSourceOrHostingContract
        VirtualizationOrBoundedLayoutProof
        PersistenceContract
        PerformanceProof
        PublicAdapterPolicy
        DocumentationAndSamples
        MeasuredRuntimeBenchmark
        KeyboardAccessibilityStressProof
        RuntimeFaultStrictMode
        TimeMotionOwnership
        ControlSpecificProductionGapClosure
        HostingContractClosure
        RoutingShellBoundaryClosure
        ProviderHostAdoptionClosure
        DashboardResizeHostSampleClosure
        BenchmarkBaselineThresholdPolicy
    End Enum

    Friend Enum DRAVOLIOQualityEvidenceCertificationKind
        ''' <summary>
        ''' DeclaredOnly is 0, so an unset certification kind is DeclaredOnly.
        ''' </summary>
        DeclaredOnly
        GateCertified
        EvidenceCertified
    End Enum

    Friend Enum DRAVOLIOCommercialReadinessFindingSeverity
        Info
        Warning
        [Error]
    End Enum

End Namespace
