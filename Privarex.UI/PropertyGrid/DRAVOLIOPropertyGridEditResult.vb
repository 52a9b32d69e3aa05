Option Strict On
Option Explicit On

Namespace PropertyGrid

    ''' <summary>
    ''' Outcome of one property edit: the old and new value on success, or why it failed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridEditResult

        Private Sub New(success As Boolean, oldValue As Object, newValue As Object, message As String)
            Me.Success = success
            Me.OldValue = oldValue
            Me.NewValue = newValue
            Me.Message = If(message, String.Empty)
        End Sub

        Friend Shared Function Succeeded(oldValue As Object, newValue As Object) As DRAVOLIOPropertyGridEditResult
            Return New DRAVOLIOPropertyGridEditResult(True, oldValue, newValue, String.Empty)
        End Function

        ''' <summary>
        ''' The value is left as it was; OldValue and NewValue both hold it.
        ''' </summary>
        Friend Shared Function Failed(currentValue As Object, message As String) As DRAVOLIOPropertyGridEditResult
            Return New DRAVOLIOPropertyGridEditResult(False, currentValue, currentValue, message)
        End Function

        Friend ReadOnly Property Success As Boolean
        Friend ReadOnly Property OldValue As Object
        Friend ReadOnly Property NewValue As Object
        Friend ReadOnly Property Message As String

    End Class

End Namespace
