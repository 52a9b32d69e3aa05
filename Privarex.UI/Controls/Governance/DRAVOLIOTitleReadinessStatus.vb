' Title readiness outcomes: Ready at 0, or one of five BlockedBy causes.
Namespace Controls.Governance

    Friend Enum DRAVOLIOTitleReadinessStatus
        Ready
        BlockedByMissingTitleTypographyPolicy
        BlockedByMissingSeparatorPolicy
        BlockedByMissingRtlShapedTextRoute
        BlockedByMissingThemeHierarchyRoute
        BlockedByPublicApiLeak
    End Enum

End Namespace
