' Declares time picker readiness outcomes and the clock format choice; each has its first member,
' Ready or TwentyFourHour, as the zero default.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components
#Region " CORE TYPES "

    Friend Enum DRAVOLIOTimePickerReadinessStatus
        Ready
        MissingOfficialPopupRoute
        MissingCultureOrKeyboardPolicy
        MissingManualEditPolicy
        ParallelClockOrNativeWrapperPathDetected
        MissingClockFormatPolicy
        MissingCommitClosePolicy
        MissingCompletedDigitAutoCommitPolicy
    End Enum

    Friend Enum DRAVOLIOTimePickerClockFormatKind
        TwentyFourHour
        TwelveHour
    End Enum


#End Region

End Namespace
