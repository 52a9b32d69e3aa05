Namespace Components.Governance
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPathTextBoxReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOPathTextBoxReadinessStatus

        Friend Sub New(status As DRAVOLIOPathTextBoxReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOPathTextBoxReadinessManifest
            Return New DRAVOLIOPathTextBoxReadinessManifest(DRAVOLIOPathTextBoxReadinessStatus.Ready)
        End Function
    End Class
End Namespace
