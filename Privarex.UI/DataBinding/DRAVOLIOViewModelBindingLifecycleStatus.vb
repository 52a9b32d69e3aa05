' Lifecycle events and states of a view model binding, running from Active at 0 through Disposed
' and EvidenceOnly.
Namespace DataBinding

    Friend Enum DRAVOLIOViewModelBindingLifecycleStatus
        Active
        SourceNotificationSubscribed
        SourceNotificationUnsubscribed
        CommandRegistered
        CommandReleased
        ReentrantRefreshBlocked
        ReentrantPushBlocked
        SourceUnavailable
        Disposed
        EvidenceOnly
    End Enum

End Namespace
