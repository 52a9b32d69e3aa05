Namespace FloatRuntime

''' <summary>
''' Outcome of a show request: opened, queued, reused or rejected with a reason.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatShowResult

    Friend ReadOnly Property Status As DRAVOLIOFloatShowStatus
    Friend ReadOnly Property Handle As DRAVOLIOFloatHandle
    Friend ReadOnly Property Reason As String

    ''' <summary>
    ''' The constructor is private, so results come only from the four factories. A Nothing reason
    ''' is stored as an empty string.
    ''' </summary>
    Private Sub New(status As DRAVOLIOFloatShowStatus, handle As DRAVOLIOFloatHandle, reason As String)
        Me.Status = status
        Me.Handle = handle
        Me.Reason = If(reason, String.Empty)
    End Sub

    ''' <summary>
    ''' Every status except Rejected means the runtime took the request.
    ''' </summary>
    Friend ReadOnly Property IsAccepted As Boolean
        Get
            ' Opened, Queued and Reused all count as accepted. A Queued result is accepted even
            ' though it has no handle.
            Return Status <> DRAVOLIOFloatShowStatus.Rejected
        End Get
    End Property

    ''' <summary>
    ''' Only Opened and Reused carry a handle; Queued and Rejected are built with Nothing.
    ''' </summary>
    Friend ReadOnly Property HasHandle As Boolean
        Get
            Return Handle IsNot Nothing
        End Get
    End Property

    Friend Shared Function Opened(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatShowResult
        Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Opened, handle, String.Empty)
    End Function

    ''' <summary>
    ''' A queued result keeps the reason text the caller gave and no handle.
    ''' </summary>
    Friend Shared Function Queued(reason As String) As DRAVOLIOFloatShowResult
        Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Queued, Nothing, reason)
    End Function

    Friend Shared Function Reused(handle As DRAVOLIOFloatHandle) As DRAVOLIOFloatShowResult
        Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Reused, handle, String.Empty)
    End Function

    ''' <summary>
    ''' A rejected result carries only the reason, so Reason is where a caller finds why the show
    ''' failed.
    ''' </summary>
    Friend Shared Function Rejected(reason As String) As DRAVOLIOFloatShowResult
        Return New DRAVOLIOFloatShowResult(DRAVOLIOFloatShowStatus.Rejected, Nothing, reason)
    End Function

End Class

End Namespace
