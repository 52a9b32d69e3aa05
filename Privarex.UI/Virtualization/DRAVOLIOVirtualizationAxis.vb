' Virtualization axis; Vertical is zero, the unassigned default.
Namespace Virtualization

    Friend Enum DRAVOLIOVirtualizationAxis
        Vertical
        Horizontal
    End Enum

End Namespace
