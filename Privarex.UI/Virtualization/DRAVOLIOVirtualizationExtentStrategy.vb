Namespace Virtualization

    ''' <summary>
    ''' Values follow declared order from zero: EstimatedFixedExtent is 0, TileGridMeasuredCells is
    ''' 3.
    ''' </summary>
    Friend Enum DRAVOLIOVirtualizationExtentStrategy
        EstimatedFixedExtent
        EstimatedWithMeasuredOverrides
        HierarchicalVisibleProjection
        TileGridMeasuredCells
    End Enum

End Namespace
