' Lists image viewer surface contract statuses: Unknown is zero, Closed is one, and twelve more
' each name one missing item or unwanted presence.
Namespace Components
    Friend Enum DRAVOLIOImageViewerSurfaceContractStatus
        Unknown
        Closed
        MissingSurfacePolicy
        MissingMediaSurfaceProfile
        MissingRegionBindings
        MissingIndependentRegionMaterials
        MissingOfficialMaterials
        MissingPanelShellRootProof
        MissingLayoutRegionProof
        MissingRenderRouteProof
        LegacyMediaPainterPathPresent
        MissingProfileSwitchProof
        MediaShellLiteralPresent
        UnexpectedDefaultMaterialMap
    End Enum
End Namespace
