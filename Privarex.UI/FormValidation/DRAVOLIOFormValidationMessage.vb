Option Strict On
Option Explicit On

Namespace FormValidation
    ''' <summary>
    ''' One validation finding for a form field: which field, what is wrong, which rule kind found it
    ''' and the status it gave.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormValidationMessage

        Friend Sub New(fieldKey As String,
                       fieldLabel As String,
                       message As String,
                       ruleKind As DRAVOLIOFormValidationRuleKind,
                       status As DRAVOLIOFormValidationStatus)
            Me.FieldLabel = If(fieldLabel, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.Status = status
        End Sub

        Friend ReadOnly Property FieldLabel As String

        Friend ReadOnly Property Message As String

        Friend ReadOnly Property Status As DRAVOLIOFormValidationStatus

        ''' <summary>
        ''' True for an invalid value, a missing field or reader, a missing command registry or a
        ''' failed submit; other statuses are shown as warnings.
        ''' </summary>
        Friend ReadOnly Property IsError As Boolean
            Get
                Select Case Status
                    Case DRAVOLIOFormValidationStatus.Invalid,
                         DRAVOLIOFormValidationStatus.MissingField,
                         DRAVOLIOFormValidationStatus.MissingFieldReader,
                         DRAVOLIOFormValidationStatus.MissingCommandRegistry,
                         DRAVOLIOFormValidationStatus.Failed
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property
    End Class
End Namespace
