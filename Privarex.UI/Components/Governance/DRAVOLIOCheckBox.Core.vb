Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    ''' <summary>
    ''' Core-level readiness states for DRAVOLIOCheckBox beyond ControlArchitecture route registration.
    ''' </summary>
    Friend Enum DRAVOLIOCheckBoxReadinessStatus
        ''' <summary>
        ''' Ready is member 0, so an unset status reads as Ready.
        ''' </summary>
        Ready
        BlockedByMissingInteractionPolicy
        BlockedByMissingKeyboardToggle
        BlockedByMissingPremiumGlyphGeometry
        BlockedByMissingOfficialThemeSurfaceRoute
        BlockedByPublicApiLeak
    End Enum
End Namespace
