' Visual interaction states. Normal is 0, so it is the unset default.
Namespace General

    Friend Enum DRAVOLIOVisualInteractionState
        Normal
        Hover
        Pressed
        Selected
        Focused
        Disabled
    End Enum

End Namespace
