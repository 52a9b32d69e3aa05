Namespace Components.Governance
    ''' <summary>
    ''' Immutable readiness record; the status is fixed at construction and never changes
    ''' afterward.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIONumericTextBoxReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIONumericTextBoxReadinessStatus

        Friend Sub New(status As DRAVOLIONumericTextBoxReadinessStatus)
            Me.Status = status
        End Sub

        ''' <summary>
        ''' Returns a new instance on each call, with status Ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIONumericTextBoxReadinessManifest
            Return New DRAVOLIONumericTextBoxReadinessManifest(DRAVOLIONumericTextBoxReadinessStatus.Ready)
        End Function
    End Class
End Namespace
