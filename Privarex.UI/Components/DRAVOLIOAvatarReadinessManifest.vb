Namespace Components
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOAvatarReadinessStatus

        Friend Sub New(status As DRAVOLIOAvatarReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function Ready() As DRAVOLIOAvatarReadinessManifest
            Return New DRAVOLIOAvatarReadinessManifest(DRAVOLIOAvatarReadinessStatus.Ready)
        End Function
    End Class
End Namespace
