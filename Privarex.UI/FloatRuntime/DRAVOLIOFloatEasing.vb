' Easing curves for float animation. Linear is 0, so it is the unset default.
Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatEasing
        Linear
        Standard
        Emphasized
        Decelerate
        Accelerate
    End Enum

End Namespace
