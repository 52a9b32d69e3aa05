Namespace Controls

    ''' <summary>
    ''' Flow orientation for the official DRAVOLIO Stepper contract.
    ''' </summary>
    Public Enum DRAVOLIOStepperOrientation
        ''' <summary>
        ''' Horizontal is zero, so an unset orientation is Horizontal.
        ''' </summary>
        Horizontal
        Vertical
    End Enum

    ''' <summary>
    ''' State contract for one Stepper item.
    ''' </summary>
    Public Enum DRAVOLIOStepperStepState
        Pending
        Current
        Completed
        Disabled
        ''' <summary>
        ''' Error is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        [Error]
    End Enum

    ''' <summary>
    ''' Ready is zero, so a status that was never assigned reads as Ready.
    ''' </summary>
    Friend Enum DRAVOLIOStepperReadinessStatus
        Ready
        MissingFlowPolicy
        MissingConnectorPolicy
        MissingKeyboardPolicy
        BoundaryViolation
    End Enum

End Namespace
