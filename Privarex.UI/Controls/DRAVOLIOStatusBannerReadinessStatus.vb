' Outcomes of a status banner readiness check, from Ready at 0 through a block by a parallel
' notification route.
Namespace Controls

    Friend Enum DRAVOLIOStatusBannerReadinessStatus
        Ready
        MissingVisualPolicy
        MissingSemanticTonePolicy
        MissingOfficialIconPolicy
        MissingWrappingPolicy
        BlockedByParallelNotificationRoute
    End Enum

End Namespace
