Namespace Motion
    ''' <summary>
    ''' Defines <see cref="DRAVOLIOMotionConsumerKind"/> values.
    ''' </summary>
    Friend Enum DRAVOLIOMotionConsumerKind

        ''' <summary>
        ''' Represents the HoverFeedback member.
        ''' </summary>
        HoverFeedback

        ''' <summary>
        ''' Represents the PressFeedback member.
        ''' </summary>
        PressFeedback

        ''' <summary>
        ''' Represents the FloatTransition member.
        ''' </summary>
        FloatTransition

        ''' <summary>
        ''' Represents the SelectionMovement member.
        ''' </summary>
        SelectionMovement

        ''' <summary>
        ''' Represents the FocusTransition member.
        ''' </summary>
        FocusTransition

        ''' <summary>
        ''' Represents the ValueFeedback member.
        ''' </summary>
        ValueFeedback

        ''' <summary>
        ''' Represents the DisclosureMotion member.
        ''' </summary>
        DisclosureMotion

        ''' <summary>
        ''' Represents the LayoutTransition member.
        ''' </summary>
        LayoutTransition

    End Enum
    ''' <summary>
    ''' Defines <see cref="DRAVOLIOMotionConsumerProofKind"/> values.
    ''' </summary>
    Friend Enum DRAVOLIOMotionConsumerProofKind

        ''' <summary>
        ''' Represents the DeclaredContract member.
        ''' </summary>
        DeclaredContract

        ''' <summary>
        ''' Represents the TokenPlan member.
        ''' </summary>
        TokenPlan

        ''' <summary>
        ''' Represents the FrameConsumer member.
        ''' </summary>
        FrameConsumer

        ''' <summary>
        ''' Represents the TimelineRunner member.
        ''' </summary>
        TimelineRunner

        ''' <summary>
        ''' Represents the FloatRuntimeInherited member.
        ''' </summary>
        FloatRuntimeInherited

    End Enum
End Namespace
