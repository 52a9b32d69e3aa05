Namespace Components
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTopBarReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOTopBarReadinessStatus

        Friend Sub New(status As DRAVOLIOTopBarReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTopBarReadinessManifest
            Return New DRAVOLIOTopBarReadinessManifest(DRAVOLIOTopBarReadinessStatus.Ready)
        End Function
    End Class
End Namespace
