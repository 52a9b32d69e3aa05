' Layer levels start at 1, so the default value 0 names no member.
Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatLayerLevel
        Passive = 1
        Interactive = 2
        Modal = 3
        SystemCritical = 4
    End Enum

End Namespace
