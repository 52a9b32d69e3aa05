' Ranks commercial readiness stages and public adapter exposure states, each starting from Unknown
' at 0.
Namespace Quality


    Friend Enum DRAVOLIOCommercialReadinessStage
        Unknown
        Experimental
        CompactPreview
        ProductionCandidate
        ProductionReady
    End Enum

    Friend Enum DRAVOLIOPublicAdapterExposureStatus
        Unknown
        NotApplicable
        FriendOnlyPrototype
        PublicCandidateBlocked
        PublicContractApproved
    End Enum

End Namespace
