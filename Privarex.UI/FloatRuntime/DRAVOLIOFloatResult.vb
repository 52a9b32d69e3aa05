Namespace FloatRuntime

''' <summary>
''' How a float ended and the value it produced.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatResult

    ''' <summary>
    ''' Shared result with status None, no value and an empty error message. Every property is
    ''' read-only, so this one instance can be handed to every caller.
    ''' </summary>
    Friend Shared ReadOnly Property None As New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.None, Nothing, String.Empty)

    Friend ReadOnly Property Status As DRAVOLIOFloatResultStatus
    Friend ReadOnly Property Value As Object
    Friend ReadOnly Property ErrorMessage As String

    Friend Sub New(status As DRAVOLIOFloatResultStatus, value As Object, errorMessage As String)
        Me.Status = status
        Me.Value = value
        ' A Nothing message is stored as an empty string, so callers can test ErrorMessage.Length
        ' without checking for Nothing first.
        Me.ErrorMessage = If(errorMessage, String.Empty)
    End Sub

    Friend Shared Function Accepted(value As Object) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Accepted, value, String.Empty)
    End Function

    ''' <summary>
    ''' Cancelled and Dismissed build the same shape and differ only in status. Their value is
    ''' optional and defaults to Nothing.
    ''' </summary>
    Friend Shared Function Cancelled(Optional value As Object = Nothing) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Cancelled, value, String.Empty)
    End Function

    Friend Shared Function Dismissed(Optional value As Object = Nothing) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Dismissed, value, String.Empty)
    End Function

    ''' <summary>
    ''' Failed never carries a value. A Nothing message still reaches the constructor and becomes an
    ''' empty string there.
    ''' </summary>
    Friend Shared Function Failed(errorMessage As String) As DRAVOLIOFloatResult
        Return New DRAVOLIOFloatResult(DRAVOLIOFloatResultStatus.Failed, Nothing, errorMessage)
    End Function

End Class

End Namespace
