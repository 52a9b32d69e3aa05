Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    ''' <summary>
    ''' Core-level readiness states for DRAVOLIORadioButton beyond ControlArchitecture route registration.
    ''' </summary>
    Friend Enum DRAVOLIORadioButtonReadinessStatus
        ''' <summary>
        ''' Ready is member 0, so an unset status reads as Ready.
        ''' </summary>
        Ready
        BlockedByMissingGroupPolicy
        BlockedByMissingKeyboardPeerNavigation
        BlockedByMissingPremiumDotGeometry
        BlockedByMissingOfficialThemeSurfaceRoute
        BlockedByPublicApiLeak
    End Enum
End Namespace
