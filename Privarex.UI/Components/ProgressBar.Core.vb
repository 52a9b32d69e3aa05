' Declares progress bar state in Components and frame mode and label placement in Controls; each
' first member is the zero default.
Namespace Components
    Public Enum DRAVOLIOProgressBarState
        Normal
        Success
        Warning
        Danger
    End Enum
End Namespace

Namespace Controls
    Public Enum DRAVOLIOProgressBarFrameMode
        None
        ContainedField
    End Enum

    Public Enum DRAVOLIOProgressBarLabelPlacement
        None
        Top
        Bottom
        Left
        Right
        InsideCenter
    End Enum
End Namespace
