' Flags for transition effects. Fade is 1 and each later member shifts the bit left by one, so
' Fade Or Scale is 3.
Imports System

Namespace FloatRuntime

    <Flags()>
    Friend Enum DRAVOLIOFloatTransitionKind
        None = 0
        Fade = 1
        Scale = 1 << 1
        SlideFromLeft = 1 << 2
        SlideFromRight = 1 << 3
        SlideFromTop = 1 << 4
        SlideFromBottom = 1 << 5
    End Enum

End Namespace
