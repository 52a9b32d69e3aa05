Namespace Rendering
    ''' <summary>
    ''' Immutable status for friend-only visual material region composition.
    ''' The status stays internal so implementation, research and tests can
    ''' inspect the migration without exposing a new public contract.
    ''' </summary>
    Friend Enum DRAVOLIOVisualMaterialRegionCompositionStatus
        ''' <summary>
        ''' Unknown is member zero, so an unevaluated status never reads as Closed.
        ''' </summary>
        Unknown
        Closed
        BlockedByMissingFriendComposition
        BlockedByMissingSemanticGatewayRoutes
        BlockedByMissingImageViewerAuthoringProof
        ''' <summary>
        ''' Flags a public region API, which the summary says this migration must not expose.
        ''' </summary>
        BlockedByPublicRegionApi
    End Enum
End Namespace
