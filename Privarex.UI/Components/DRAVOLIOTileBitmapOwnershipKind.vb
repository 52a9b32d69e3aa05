' Names who owns a tile bitmap and from which source; None is the zero default.
Namespace Components
    Friend Enum DRAVOLIOTileBitmapOwnershipKind
        None
        BorrowedDirect
        BorrowedProviderSnapshot
        BorrowedSharedCache
        OwnedDirect
        OwnedProviderSnapshot
        OwnedFrameCache
    End Enum
End Namespace
