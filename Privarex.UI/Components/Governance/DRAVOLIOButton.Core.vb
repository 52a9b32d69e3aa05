' Declares a Friend readiness status for the button in Components.Governance and a public icon
' placement enum in Controls, so one file spans two namespaces.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    ''' <summary>
    ''' Core-level readiness states for DRAVOLIOButton beyond the ControlArchitecture baseline contract.
    ''' </summary>
    Friend Enum DRAVOLIOButtonReadinessStatus
        ''' <summary>
        ''' Ready is zero, so an unset status reads as Ready.
        ''' </summary>
        Ready
        BlockedByMissingArchitectureRegistration
        BlockedByMissingActivationPolicy
        BlockedByMissingCommandBoundary
        BlockedByMissingLayoutInvalidation
        BlockedByParallelButtonPath
    End Enum
End Namespace

Namespace Controls
    Public Enum DRAVOLIOButtonIconPlacement
        Left
        Right
        Top
        Bottom
    End Enum
End Namespace
