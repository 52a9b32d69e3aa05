Option Strict On
Option Explicit On

Namespace FormValidation
    ''' <summary>
    ''' Internal submit result for DRAVOLIOFormSession.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormSubmitResult
        ''' <summary>
        ''' Nothing becomes empty and the message is trimmed. Status and summary are stored exactly
        ''' as given.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOFormValidationStatus, summary As DRAVOLIOFormValidationSummary, message As String)
            Me.Status = status
            Me.Summary = summary
            Me.Message = (If(message, String.Empty)).Trim()
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus

        Friend ReadOnly Property Summary As DRAVOLIOFormValidationSummary

        Friend ReadOnly Property Message As String

        Friend ReadOnly Property Submitted As Boolean
            Get
                Return Status = DRAVOLIOFormValidationStatus.Submitted
            End Get
        End Property

        ''' <summary>
        ''' Invalid and MissingCommandRegistry also count as blocked. A Failed result is neither
        ''' Submitted nor Blocked.
        ''' </summary>
        Friend ReadOnly Property Blocked As Boolean
            Get
                Return Status = DRAVOLIOFormValidationStatus.SubmissionBlocked OrElse
               Status = DRAVOLIOFormValidationStatus.Invalid OrElse
               Status = DRAVOLIOFormValidationStatus.MissingCommandRegistry
            End Get
        End Property
    End Class
End Namespace
