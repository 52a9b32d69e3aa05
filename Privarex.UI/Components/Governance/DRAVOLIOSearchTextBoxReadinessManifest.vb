Namespace Components.Governance
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSearchTextBoxReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOSearchTextBoxReadinessStatus

        Friend Sub New(status As DRAVOLIOSearchTextBoxReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOSearchTextBoxReadinessManifest
            Return New DRAVOLIOSearchTextBoxReadinessManifest(DRAVOLIOSearchTextBoxReadinessStatus.Ready)
        End Function
    End Class
End Namespace
