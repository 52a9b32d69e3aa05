Namespace Components.Governance
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMultilineTextBoxReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOMultilineTextBoxReadinessStatus

        Friend Sub New(status As DRAVOLIOMultilineTextBoxReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMultilineTextBoxReadinessManifest
            Return New DRAVOLIOMultilineTextBoxReadinessManifest(DRAVOLIOMultilineTextBoxReadinessStatus.Ready)
        End Function
    End Class
End Namespace
