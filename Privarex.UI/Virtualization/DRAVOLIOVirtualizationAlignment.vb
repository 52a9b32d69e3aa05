' Alignment choices for virtualization; End is bracketed because it is a keyword.
Namespace Virtualization

    Friend Enum DRAVOLIOVirtualizationAlignment
        Start
        Center
        [End]
        Nearest
    End Enum

End Namespace
