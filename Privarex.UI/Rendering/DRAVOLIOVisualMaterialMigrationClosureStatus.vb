Namespace Rendering
    ''' <summary>
    ''' Immutable status for the visual material migration closure gate.
    ''' The status separates missing architectural steps from renderer bugs so
    ''' research and implementation can close one foundation slice at a time.
    ''' </summary>
    Friend Enum DRAVOLIOVisualMaterialMigrationClosureStatus
        ''' <summary>
        ''' Unknown is member zero, so a status that was never computed cannot read as Closed.
        ''' </summary>
        Unknown
        Closed
        BlockedBySurfaceAlignment
        BlockedByMaterialRuntime
        BlockedByThemeBoundary
        BlockedByOwnershipGap
    End Enum
End Namespace
