' Public placement corners and colour tones for toasts, plus an internal readiness status.
Namespace Controls

    Public Enum DRAVOLIOToastPlacement
        BottomRight
        BottomLeft
        TopRight
        TopLeft
    End Enum

    Public Enum DRAVOLIOToastTone
        Neutral
        Success
        Info
        Warning
        Danger
    End Enum

    ''' <summary>
    ''' In each of these enums the first member is 0 and so is the unset default: BottomRight,
    ''' Neutral and Ready.
    ''' </summary>
    Friend Enum DRAVOLIOToastReadinessStatus
        Ready
        MissingVisualLifecyclePolicy
        MissingContinuousLifetimePolicy
        MissingFloatRuntimeBoundary
        BlockedByPublicToastItemRoute
        BlockedByParallelToastService
    End Enum

End Namespace
