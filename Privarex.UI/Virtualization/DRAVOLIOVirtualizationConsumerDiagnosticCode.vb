' Fallback codes for virtualization consumers: six for tile box pointer and wheel handling and
' five for drop-down steps. None, at zero, is the default, and
' DRAVOLIOVirtualizationConsumerDiagnosticContexts has one context string for each of the other
' codes.
Namespace Virtualization

    Friend Enum DRAVOLIOVirtualizationConsumerDiagnosticCode
        None
        TileBoxPointerMoveFallback
        TileBoxPointerDownFallback
        TileBoxPointerUpFallback
        TileBoxWheelFallback
        TileBoxPointerLeaveFallback
        TileBoxPointerCancelFallback
        DropDownContextProviderFallback
        DropDownScrollFactoryFallback
        DropDownInvalidateFallback
        DropDownRestoreScrollOffsetFallback
        DropDownEnsureSelectedVisibleFallback
    End Enum

End Namespace
