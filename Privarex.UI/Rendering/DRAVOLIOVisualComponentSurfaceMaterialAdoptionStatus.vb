Namespace Rendering
    ''' <summary>
    ''' Closure status for component-specific surface material routes.
    ''' It separates "route exists" from "interactive component uses it".
    ''' </summary>
    Friend Enum DRAVOLIOVisualComponentSurfaceMaterialAdoptionStatus
        ''' <summary>
        ''' Closed is member zero, so an unassigned adoption status reads as Closed.
        ''' </summary>
        Closed
        BlockedByCardPrimitiveRoute
        BlockedByDefaultSurfaceConsumerRoute
        BlockedByDirectContainerRoute
        BlockedByFrameBodyMaterialRoute
        BlockedByInteractiveScopeLeak
    End Enum
End Namespace
