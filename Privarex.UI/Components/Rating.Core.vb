' Lists rating readiness outcomes: Ready as zero, three leaks, then IncompleteEvidence.
Namespace Components
    Friend Enum DRAVOLIORatingReadinessStatus
        Ready
        BlockedByReviewStorageLeak
        BlockedByAnalyticsLeak
        BlockedByFeedbackSubmissionLeak
        IncompleteEvidence
    End Enum
End Namespace
