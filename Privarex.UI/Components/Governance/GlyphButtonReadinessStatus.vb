Option Strict On
Option Explicit On
Option Infer Off


Namespace Components.Governance
    ''' <summary>
    ''' Core-level readiness states for DRAVOLIOGlyphButton beyond the ControlArchitecture baseline contract.
    ''' </summary>
    Friend Enum GlyphButtonReadinessStatus
        ''' <summary>
        ''' Ready is member 0, so an unset status reads as Ready.
        ''' </summary>
        Ready
        BlockedByMissingInteractionPolicy
        BlockedByMissingKeyboardActivation
        BlockedByMissingFocusVisualState
        BlockedByMissingRendererRoute
        BlockedByPublicSurfaceLeak
    End Enum
End Namespace
