' Parts of a toast that a hit test can report. None is 0 and means no part was hit.
Namespace Controls

    Friend Enum DRAVOLIOToastHitPart
        None
        Body
        ActionButton
        UndoButton
        CloseButton
    End Enum

End Namespace
