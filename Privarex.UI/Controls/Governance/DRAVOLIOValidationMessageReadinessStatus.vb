' Validation message readiness outcomes: Ready at 0, or one of seven BlockedBy causes, ending with
' a public API leak.
Namespace Controls.Governance

    Friend Enum DRAVOLIOValidationMessageReadinessStatus
        Ready
        BlockedByMissingPresentationPolicy
        BlockedByMissingSemanticToneRoute
        BlockedByMissingDravolioIconRoute
        BlockedByMissingFormValidationBoundary
        BlockedByDuplicateValidationVocabulary
        BlockedByNativeErrorProviderRoute
        BlockedByPublicApiLeak
    End Enum

End Namespace
