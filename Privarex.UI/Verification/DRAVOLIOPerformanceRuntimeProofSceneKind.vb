Namespace Verification
    ''' <summary>
    ''' Commercial runtime proof scenes required by the performance closure lane.
    ''' </summary>
    Friend Enum DRAVOLIOPerformanceRuntimeProofSceneKind
        ''' <summary>
        ''' Each member is one scene the performance lane requires; adding a member adds to the
        ''' required set.
        ''' </summary>
        TileBoxSelection
        TileBoxScroll
        DropDownOpen
        ComboBoxScroll
        DataGridScroll
        TextInputTyping
        FileExplorerLoad
        VirtualizationJump
        TopBarMenuMorph
        MotionTransition
        MotionMultipleConsumers
        MotionReducedMotion
        MotionFloatContent
    End Enum
End Namespace
