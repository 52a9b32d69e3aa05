' Strategies for windowing large data: the shared virtualization controller, a composed form of
' it, or one of five domain-specific windows.
Namespace Virtualization

    Friend Enum DRAVOLIOLargeDataWindowingStrategy
        SharedVirtualizationController
        ComposedSharedVirtualizationController
        DomainSpecificRowWindow
        DomainSpecificMatrixWindow
        DomainSpecificBoardWindow
        DomainSpecificVisibleRangeWindow
        DomainSpecificLayoutWindow
    End Enum

End Namespace
