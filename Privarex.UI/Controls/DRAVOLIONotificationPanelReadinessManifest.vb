' An immutable readiness record for the notification panel. The private constructor stores seven
' values, and CreateCurrent is the only way to build one. Three of the flags come from
' content-policy constants; the rest are literal True, with status Ready. IsReady combines all
' seven values.
Namespace Controls

    Friend NotInheritable Class DRAVOLIONotificationPanelReadinessManifest

        Private Sub New(
            ByVal status As DRAVOLIONotificationPanelReadinessStatus,
            ByVal hasContentPolicy As Boolean,
            ByVal hasReadStateBoundary As Boolean,
            ByVal hasActionBoundary As Boolean,
            ByVal hasRtlPolicy As Boolean,
            ByVal notificationQueueOrServiceAbsent As Boolean,
            ByVal virtualizationOwnerAbsent As Boolean
        )
            _Status = status
            _HasContentPolicy = hasContentPolicy
            _HasReadStateBoundary = hasReadStateBoundary
            _HasActionBoundary = hasActionBoundary
            _HasRtlPolicy = hasRtlPolicy
            _NotificationQueueOrServiceAbsent = notificationQueueOrServiceAbsent
            _VirtualizationOwnerAbsent = virtualizationOwnerAbsent
        End Sub

        ''' <summary>
        ''' The action, queue and virtualization flags are read from the content policy at call
        ''' time, so changing those constants changes what every new manifest reports.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIONotificationPanelReadinessManifest
            Return New DRAVOLIONotificationPanelReadinessManifest(
                DRAVOLIONotificationPanelReadinessStatus.Ready,
                True,
                True,
                DRAVOLIONotificationPanelContentPolicy.HasActionBoundary,
                True,
                DRAVOLIONotificationPanelContentPolicy.HasNoNotificationQueueOrService,
                DRAVOLIONotificationPanelContentPolicy.HasNoVirtualizationOwner
            )
        End Function

        Friend ReadOnly Property Status As DRAVOLIONotificationPanelReadinessStatus
        Friend ReadOnly Property HasContentPolicy As Boolean
        Friend ReadOnly Property HasReadStateBoundary As Boolean
        Friend ReadOnly Property HasActionBoundary As Boolean
        Friend ReadOnly Property HasRtlPolicy As Boolean
        Friend ReadOnly Property NotificationQueueOrServiceAbsent As Boolean
        Friend ReadOnly Property VirtualizationOwnerAbsent As Boolean
        ''' <summary>
        ''' IsReady is True only when the status is Ready and all six flags are True. Any single
        ''' False flag, or any other status, makes it False.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIONotificationPanelReadinessStatus.Ready AndAlso
                    HasContentPolicy AndAlso
                    HasReadStateBoundary AndAlso
                    HasActionBoundary AndAlso
                    HasRtlPolicy AndAlso
                    NotificationQueueOrServiceAbsent AndAlso
                    VirtualizationOwnerAbsent
            End Get
        End Property

    End Class

End Namespace
