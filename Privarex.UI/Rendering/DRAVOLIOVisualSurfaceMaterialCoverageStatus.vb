Namespace Rendering
    ''' <summary>
    ''' Coverage status for extending surface material governance from central
    ''' shells to component adopters.
    ''' </summary>
    Friend Enum DRAVOLIOVisualSurfaceMaterialCoverageStatus
        ''' <summary>
        ''' Closed is member zero, so an unassigned coverage status reads as Closed.
        ''' </summary>
        Closed
        BlockedByMissingComponentGateway
        BlockedByLowLevelComponentRouteLeak
        BlockedByIncompleteCentralRouteCoverage
        BlockedByIncompleteComponentSurfaceCoverage
        BlockedByInteractiveScopeLeak
    End Enum
End Namespace
