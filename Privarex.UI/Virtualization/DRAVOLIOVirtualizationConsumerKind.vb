Namespace Virtualization

    ''' <summary>
    ''' Members take default Integer values from zero in order, so LinearTextList is 0 and
    ''' FileExplorerSurface is 6.
    ''' </summary>
    Friend Enum DRAVOLIOVirtualizationConsumerKind
        LinearTextList
        MultiModeItemList
        TabularDataGrid
        HierarchicalTree
        TileSurface
        PopupList
        FileExplorerSurface
    End Enum

End Namespace
