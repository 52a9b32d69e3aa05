' Names reference points on the float bounds or on its anchor that serve as a transition origin.
' Auto is 0, so it is the default.
Namespace FloatRuntime

    Friend Enum DRAVOLIOFloatTransitionOriginKind
        Auto
        BoundsCenter
        BoundsTopLeft
        BoundsTopCenter
        BoundsBottomLeft
        BoundsBottomCenter
        BoundsLeftCenter
        BoundsRightCenter
        AnchorTopLeft
        AnchorTopCenter
        AnchorBottomLeft
        AnchorBottomCenter
    End Enum

End Namespace
