Namespace Motion

    ''' <summary>
    ''' None is 0. DragFeedback is 22 here, unlike its value in DRAVOLIOMotionPurpose, so map tokens to
    ''' purposes by name.
    ''' </summary>
    Friend Enum DRAVOLIOMotionTokenId
        None
        HoverEnter
        HoverExit
        PressDown
        PressRelease
        FloatOpen
        FloatClose
        SelectionMove
        FocusIn
        FocusOut
        ValueChange
        MenuButtonMorph
        DisclosureOpen
        DisclosureClose
        IndicatorMove
        RowSelectionMove
        ValueScrub
        ValidationReveal
        BadgePulse
        ItemAdd
        ItemRemove
        PanelReveal
        DragFeedback
        DropFeedback
    End Enum

    ''' <summary>
    ''' Linear is 0, so an unassigned easing is linear.
    ''' </summary>
    Friend Enum DRAVOLIOMotionEasing
        Linear
        Standard
        Emphasized
        Decelerate
        Accelerate
    End Enum

    ''' <summary>
    ''' FullMotion is 0, so an unassigned mode does not reduce motion.
    ''' </summary>
    Friend Enum DRAVOLIOMotionReducedMotionMode
        FullMotion
        PreferReducedMotion
        DisableNonEssentialMotion
    End Enum

End Namespace
