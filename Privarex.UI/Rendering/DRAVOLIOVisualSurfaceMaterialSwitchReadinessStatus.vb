Namespace Rendering
    ''' <summary>
    ''' Runtime readiness status for enabling the default surface material switch.
    ''' </summary>
    Friend Enum DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus
        ''' <summary>
        ''' Closed is member zero; an unassigned readiness status therefore reads as Closed.
        ''' </summary>
        Closed
        BlockedByMissingRuntimeSwitch
        BlockedByNonInertDefault
        BlockedBySlotResolverBypass
        BlockedByRuntimeSurfaceBypass
        BlockedByFrameBackedSurfaceBypass
        BlockedByExplicitOverrideRegression
    End Enum
End Namespace
