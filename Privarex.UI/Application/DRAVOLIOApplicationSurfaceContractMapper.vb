' Translates the float runtime's enums into the application layer's enums and back, for close
' reasons, surface state and result status. Each function is a Select Case that pairs members by
' name. A Case Else fallback takes every value not listed, so a conversion never throws. For a
' value that is listed on both sides, a round trip gives back the member it started from.
Namespace Application
Friend NotInheritable Class DRAVOLIOApplicationSurfaceContractMapper
    ''' <summary>
    ''' The private constructor stops instances from being made; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The nine listed reasons map to the members of the same name. A float Programmatic value is
    ''' not listed, so it reaches Case Else and still comes out as Programmatic.
    ''' </summary>
    Friend Shared Function ToApplicationCloseReason(reason As Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason) As DRAVOLIOApplicationCloseReason
        Select Case reason
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Accepted : Return DRAVOLIOApplicationCloseReason.Accepted
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Cancelled : Return DRAVOLIOApplicationCloseReason.Cancelled
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.EscapeKey : Return DRAVOLIOApplicationCloseReason.EscapeKey
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.OutsidePointer : Return DRAVOLIOApplicationCloseReason.OutsidePointer
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Replaced : Return DRAVOLIOApplicationCloseReason.Replaced
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.OwnerDisposed : Return DRAVOLIOApplicationCloseReason.OwnerDisposed
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.CloseAll : Return DRAVOLIOApplicationCloseReason.CloseAll
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.SystemShutdown : Return DRAVOLIOApplicationCloseReason.SystemShutdown
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Failed : Return DRAVOLIOApplicationCloseReason.Failed
            ' Any value not listed above, including an integer cast to the enum that has no
            ' member, quietly becomes Programmatic.
            Case Else : Return DRAVOLIOApplicationCloseReason.Programmatic
        End Select
    End Function

    ''' <summary>
    ''' Mirror of ToApplicationCloseReason. The handle's Close uses it, so its default Programmatic
    ''' reaches the float runtime through Case Else as Programmatic.
    ''' </summary>
    Friend Shared Function ToFloatCloseReason(reason As DRAVOLIOApplicationCloseReason) As Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason
        Select Case reason
            Case DRAVOLIOApplicationCloseReason.Accepted : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Accepted
            Case DRAVOLIOApplicationCloseReason.Cancelled : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Cancelled
            Case DRAVOLIOApplicationCloseReason.EscapeKey : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.EscapeKey
            Case DRAVOLIOApplicationCloseReason.OutsidePointer : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.OutsidePointer
            Case DRAVOLIOApplicationCloseReason.Replaced : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Replaced
            Case DRAVOLIOApplicationCloseReason.OwnerDisposed : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.OwnerDisposed
            Case DRAVOLIOApplicationCloseReason.CloseAll : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.CloseAll
            Case DRAVOLIOApplicationCloseReason.SystemShutdown : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.SystemShutdown
            Case DRAVOLIOApplicationCloseReason.Failed : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Failed
            Case Else : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatCloseReason.Programmatic
        End Select
    End Function

    ''' <summary>
    ''' Five states map by name, and any other state becomes Closed. Disposed is listed on its own,
    ''' so it stays separate from Closed.
    ''' </summary>
    Friend Shared Function ToApplicationSurfaceState(state As Privarex.UI.FloatRuntime.DRAVOLIOFloatState) As DRAVOLIOApplicationSurfaceState
        Select Case state
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatState.Requested : Return DRAVOLIOApplicationSurfaceState.Requested
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatState.Opening : Return DRAVOLIOApplicationSurfaceState.Opening
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatState.Open : Return DRAVOLIOApplicationSurfaceState.Open
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatState.Closing : Return DRAVOLIOApplicationSurfaceState.Closing
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatState.Disposed : Return DRAVOLIOApplicationSurfaceState.Disposed
            ' Closed is only the fallback here, so an unexpected state reads as closed, not open.
            Case Else : Return DRAVOLIOApplicationSurfaceState.Closed
        End Select
    End Function

    ''' <summary>
    ''' Float None is not listed and falls through to None. Unknown statuses also read as None, and
    ''' FromFloatResult stores that status.
    ''' </summary>
    Friend Shared Function ToApplicationResultStatus(status As Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus) As DRAVOLIOApplicationResultStatus
        Select Case status
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Accepted : Return DRAVOLIOApplicationResultStatus.Accepted
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Cancelled : Return DRAVOLIOApplicationResultStatus.Cancelled
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Dismissed : Return DRAVOLIOApplicationResultStatus.Dismissed
            Case Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Failed : Return DRAVOLIOApplicationResultStatus.Failed
            Case Else : Return DRAVOLIOApplicationResultStatus.None
        End Select
    End Function

    ''' <summary>
    ''' Mirror of ToApplicationResultStatus, used by DRAVOLIOApplicationResult.ToFloatResult.
    ''' Application None and any unlisted value become float None.
    ''' </summary>
    Friend Shared Function ToFloatResultStatus(status As DRAVOLIOApplicationResultStatus) As Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus
        Select Case status
            Case DRAVOLIOApplicationResultStatus.Accepted : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Accepted
            Case DRAVOLIOApplicationResultStatus.Cancelled : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Cancelled
            Case DRAVOLIOApplicationResultStatus.Dismissed : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Dismissed
            Case DRAVOLIOApplicationResultStatus.Failed : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.Failed
            Case Else : Return Privarex.UI.FloatRuntime.DRAVOLIOFloatResultStatus.None
        End Select
    End Function

End Class
End Namespace
