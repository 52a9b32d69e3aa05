Option Strict On
Option Explicit On

Namespace FormValidation
    ''' <summary>
    ''' A check applied to a field value, with the message shown when the value fails it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormValidationRule
        Private ReadOnly _predicate As Func(Of Object, Boolean)

        Private Sub New(kind As DRAVOLIOFormValidationRuleKind, message As String, predicate As Func(Of Object, Boolean))
            Me.Kind = kind
            Me.Message = If(message, String.Empty)
            _predicate = predicate
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOFormValidationRuleKind

        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Fails for Nothing, DBNull and blank strings.
        ''' </summary>
        Friend Shared Function Required(message As String) As DRAVOLIOFormValidationRule
            Return New DRAVOLIOFormValidationRule(
                DRAVOLIOFormValidationRuleKind.Required,
                message,
                Function(value)
                    If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
                    Dim text As String = TryCast(value, String)
                    Return text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text)
                End Function)
        End Function

        Friend Function Validate(value As Object) As Boolean
            Return _predicate(value)
        End Function
    End Class
End Namespace
