Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    ''' <summary>
    ''' Core-level readiness states for DRAVOLIOToggleSwitch beyond ControlArchitecture route registration.
    ''' </summary>
    Friend Enum DRAVOLIOToggleSwitchReadinessStatus
        ''' <summary>
        ''' Ready is member 0, so an unset status reads as Ready.
        ''' </summary>
        Ready
        BlockedByMissingInteractionPolicy
        BlockedByMissingKeyboardStateRules
        BlockedByMissingPremiumThumbGeometry
        BlockedByMissingOfficialThemeSurfaceRoute
        BlockedByPublicApiLeak
    End Enum
End Namespace
