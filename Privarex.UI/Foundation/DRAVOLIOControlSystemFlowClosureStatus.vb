' Control system flow closure outcomes. Closed is 0, so it is the unset default.
Namespace Foundation

    Friend Enum DRAVOLIOControlSystemFlowClosureStatus
        Closed
        MissingOwnerGateway
        MissingConsumerFlow
        ParallelPathDetected
        IncompleteEvidence
    End Enum

End Namespace
