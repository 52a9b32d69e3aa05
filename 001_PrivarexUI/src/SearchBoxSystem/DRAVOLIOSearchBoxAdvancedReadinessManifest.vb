Namespace SearchBoxSystem
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSearchBoxAdvancedReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOSearchBoxAdvancedReadinessStatus

        Friend Sub New(status As DRAVOLIOSearchBoxAdvancedReadinessStatus)
            Me.Status = status
        End Sub

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOSearchBoxAdvancedReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOSearchBoxAdvancedReadinessManifest
            Return New DRAVOLIOSearchBoxAdvancedReadinessManifest(DRAVOLIOSearchBoxAdvancedReadinessStatus.Ready)
        End Function
    End Class
End Namespace
