' Where a float is placed: centred, full screen, at explicit bounds, docked to an edge, or
' anchored to one side.
Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatPlacement
        Center
        Fullscreen
        ExplicitBounds
        DockLeft
        DockRight
        DockTop
        DockBottom
        AnchorBelow
        AnchorAbove
        AnchorLeft
        AnchorRight
    End Enum

End Namespace
