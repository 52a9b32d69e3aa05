Namespace Rendering

    ''' <summary>
    ''' Canonical surface material categories. Treatment names stay outside this
    ''' vocabulary and come from the Surface Treatment implementation document.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialCategory
        ''' <summary>
        ''' Unknown is 0, so an unassigned category names no material.
        ''' </summary>
        Unknown
        Platform
        Mist
        Glass
        Crystal
        Paper
        Metal
        Media
    End Enum

    ''' <summary>
    ''' Optimization-oriented concrete material interpretation. Adaptive reads
    ''' one theme-fed base palette and is optimized for speed-critical microUI.
    ''' Native provides direct component/element presets when speed is not the
    ''' product bottleneck.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialVariant
        Unknown
        Adaptive
        Native
    End Enum

    ''' <summary>
    ''' Unknown is 0. CommerciallyReady is 1, and the rest are blocked states.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialIntegrityStatus
        Unknown
        CommerciallyReady
        BlockedByMaterialIdentity
        BlockedByFramePairing
        BlockedBySlotRouting
        BlockedByDesignerIntegration
        BlockedByScopeBoundary
        BlockedByRuntimeRoute
    End Enum

    ''' <summary>
    ''' Unknown is 0, so an unassigned status is not adoption ready.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialAdoptionStatus
        Unknown
        SlotAdoptionReady
        MissingConsumerSlotCatalog
        BlockedByComponentExplicitRuntimeBypass
        BlockedByMissingSlotRuntimeGateway
        BlockedByConsumerSlotMappingGap
    End Enum

    ''' <summary>
    ''' Ready is 0, so an unassigned field of this type already reads Ready. Assign the status
    ''' explicitly after checking.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceMaterialDesignerIntegrationStatus
        Ready
        MissingMaterialCatalog
        MissingProfileCatalog
        MissingSlotCatalog
        MissingNativeProfile
        MissingAssignmentDetails
        SnapshotMissingProfileFacts
        SnapshotMissingSlotFacts
        GateMissingNativeProfileProtection
    End Enum

End Namespace
