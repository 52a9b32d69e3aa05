' Declares the public timeline item state and the Friend readiness outcomes; Normal and Ready are
' the zero defaults.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components
#Region " CORE TYPES "

    Public Enum DRAVOLIOTimelineItemState
        [Normal]
        Completed
        Current
        Warning
        ''' <summary>
        ''' Error is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        [Error]
        Disabled
    End Enum

    Friend Enum DRAVOLIOTimelineReadinessStatus
        Ready
        MissingControlSurface
        MissingArchitectureRegistration
        MissingApplicationFactoryRoute
        MissingVisualPolicy
        MissingKeyboardSelectionPolicy
        MissingLargeListCeiling
        BlockedByParallelHistoryPath
        BlockedByRunnerOrSchedulerPath
    End Enum

#End Region

End Namespace
