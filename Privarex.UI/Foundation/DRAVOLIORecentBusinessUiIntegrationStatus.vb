' Business UI integration outcomes: Closed at 0, one of four blocks, or incomplete evidence.
Namespace Foundation

    Friend Enum DRAVOLIORecentBusinessUiIntegrationStatus
        Closed
        BlockedByArchitectureProfiles
        BlockedByOwnerSystemReadiness
        BlockedByEvidenceChain
        BlockedByParallelPath
        IncompleteEvidence
    End Enum

End Namespace
