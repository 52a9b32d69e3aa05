Namespace SearchBoxSystem
    ''' <summary>
    ''' Immutable readiness record of the advanced search box, built by
    ''' DRAVOLIOSearchBoxAdvancedState.CreateReadinessManifest.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSearchBoxAdvancedReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOSearchBoxAdvancedReadinessStatus

        Friend Sub New(status As DRAVOLIOSearchBoxAdvancedReadinessStatus)
            Me.Status = status
        End Sub

        Friend ReadOnly Property ReadyForAdvancedSearchBox As Boolean
            Get
                Return Status = DRAVOLIOSearchBoxAdvancedReadinessStatus.Ready
            End Get
        End Property
    End Class
End Namespace
