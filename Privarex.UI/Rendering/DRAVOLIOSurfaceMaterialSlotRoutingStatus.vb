' Reports slot routing as Unknown 0, ready, missing profiles, or one of three blocking reasons.
Namespace Rendering

    Friend Enum DRAVOLIOSurfaceMaterialSlotRoutingStatus
        Unknown
        SlotRoutingReady
        MissingProfiles
        BlockedByNonCanonicalMaterial
        BlockedByElementSpecificProfileName
        BlockedByResolverFailure
    End Enum

End Namespace
