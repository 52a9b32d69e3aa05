Namespace Components.Governance
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPasswordTextBoxReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOPasswordTextBoxReadinessStatus

        Friend Sub New(status As DRAVOLIOPasswordTextBoxReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOPasswordTextBoxReadinessManifest
            Return New DRAVOLIOPasswordTextBoxReadinessManifest(DRAVOLIOPasswordTextBoxReadinessStatus.Ready)
        End Function
    End Class
End Namespace
