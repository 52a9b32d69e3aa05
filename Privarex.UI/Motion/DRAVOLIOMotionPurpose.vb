Namespace Motion

    ''' <summary>
    ''' Motion-by-meaning categories used for token planning and playback.
    ''' </summary>
    Friend Enum DRAVOLIOMotionPurpose
        ''' <summary>
        ''' None takes 0, so HoverFeedback is 1 here but 0 in DRAVOLIOMotionConsumerKind. Do not cast
        ''' between the two.
        ''' </summary>
        None
        HoverFeedback
        PressFeedback
        FloatTransition
        SelectionMovement
        FocusTransition
        ValueFeedback
        DisclosureTransition
        NavigationIndicator
        ItemMutation
        DragFeedback
        ValidationFeedback
        PanelTransition
    End Enum

End Namespace
