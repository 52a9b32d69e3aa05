Namespace Application
''' <summary>
''' What a panel shell reports: the command that ended or advanced it, whether it was cancelled,
''' and the caller's user state.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationPanelResult
    Friend ReadOnly Property CommandId As String
    Friend ReadOnly Property Cancelled As Boolean
    Friend ReadOnly Property UserState As Object

    Private Sub New(commandId As String, cancelled As Boolean, userState As Object)
        Me.CommandId = If(commandId, String.Empty)
        Me.Cancelled = cancelled
        Me.UserState = userState
    End Sub

    Friend Shared Function FromCommand(commandId As String, userState As Object) As DRAVOLIOApplicationPanelResult
        Return New DRAVOLIOApplicationPanelResult(commandId, False, userState)
    End Function

    Friend Shared Function Cancel(userState As Object) As DRAVOLIOApplicationPanelResult
        Return New DRAVOLIOApplicationPanelResult(String.Empty, True, userState)
    End Function
End Class
End Namespace
