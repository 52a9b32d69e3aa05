' Slots a float can occupy. MainModal is 0, so it is the unset default.
Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatSlot
        MainModal
        Popup
        Tooltip
        Adorner
        System
    End Enum

End Namespace
