Namespace Verification
    ''' <summary>
    ''' High-level verification proof status for surface material adoption.
    ''' </summary>
    Friend Enum DRAVOLIORenderVerificationSurfaceMaterialProofStatus
        ''' <summary>
        ''' Unknown is member zero, so a status that was never evaluated does not read as Complete.
        ''' </summary>
        Unknown
        Complete
        BlockedByMissingRuntimeConsumerProof
        BlockedByMissingPublicGatewayProof
        BlockedBySceneRegistry
        IncompleteGovernance
    End Enum
End Namespace
