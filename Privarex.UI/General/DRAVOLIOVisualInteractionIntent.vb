' Visual intent for interaction styling. Normal is 0, so it is the unset default.
Namespace General

    Friend Enum DRAVOLIOVisualInteractionIntent
        Normal
        Danger
    End Enum

End Namespace
