' Label readiness outcomes: Ready at 0, or one of six blocking causes, each named BlockedBy.
Namespace Controls.Governance

    Friend Enum DRAVOLIOLabelReadinessStatus
        Ready
        BlockedByMissingTypographyPolicy
        BlockedByMissingThemeTextRoleRoute
        BlockedByMissingWrappedTextPolicy
        BlockedByMissingRtlAlignmentPolicy
        BlockedByAdHocTextMeasurement
        BlockedByPublicApiLeak
    End Enum

End Namespace
