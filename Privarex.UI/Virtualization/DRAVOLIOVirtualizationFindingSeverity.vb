' Severity of a virtualization finding; Info is zero.
Namespace Virtualization

    Friend Enum DRAVOLIOVirtualizationFindingSeverity
        Info
        Warning
        [Error]
    End Enum

End Namespace
