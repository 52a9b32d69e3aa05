Namespace FloatRuntime
''' <summary>
''' Close event data. The key fields are copied from the handle, which must not be null.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatClosedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Keeps the handle object itself next to the key values read from it, so handlers can use
    ''' either.
    ''' </summary>
    Friend ReadOnly Property Handle As DRAVOLIOFloatHandle
    Friend ReadOnly Property FloatKey As String
    Friend ReadOnly Property OwnerKey As String
    ''' <summary>
    ''' Holds whatever the handle's OwnerToken returned when these args were constructed.
    ''' </summary>
    Friend ReadOnly Property OwnerToken As DRAVOLIOFloatOwnerToken
    Friend ReadOnly Property Result As DRAVOLIOFloatResult
    ''' <summary>
    ''' Stored independently of Result, so a close reason is not derived from Result.Status.
    ''' </summary>
    Friend ReadOnly Property CloseReason As DRAVOLIOFloatCloseReason

    ''' <summary>
    ''' These flags read Result.Status. Result is never null because the constructor substitutes
    ''' DRAVOLIOFloatResult.None.
    ''' </summary>
    Friend ReadOnly Property WasAccepted As Boolean
        Get
            Return Result.Status = DRAVOLIOFloatResultStatus.Accepted
        End Get
    End Property

    ''' <summary>
    ''' Each status flag is a plain equality test on Result.Status, so a status other than these
    ''' four leaves all four false.
    ''' </summary>
    Friend ReadOnly Property WasCancelled As Boolean
        Get
            Return Result.Status = DRAVOLIOFloatResultStatus.Cancelled
        End Get
    End Property

    Friend ReadOnly Property WasDismissed As Boolean
        Get
            Return Result.Status = DRAVOLIOFloatResultStatus.Dismissed
        End Get
    End Property

    Friend ReadOnly Property Failed As Boolean
        Get
            Return Result.Status = DRAVOLIOFloatResultStatus.Failed
        End Get
    End Property

    ''' <summary>
    ''' The null check must come first, since the key copies below dereference handle; closeReason
    ''' is stored as given.
    ''' </summary>
    Friend Sub New(handle As DRAVOLIOFloatHandle, result As DRAVOLIOFloatResult, closeReason As DRAVOLIOFloatCloseReason)
        If handle Is Nothing Then
            Throw New ArgumentNullException(NameOf(handle))
        End If

        Me.Handle = handle
        FloatKey = handle.FloatKey
        OwnerKey = handle.OwnerKey
        OwnerToken = handle.OwnerToken
        ' The two-argument If evaluates the fallback only when result is Nothing, so a supplied
        ' result is kept unchanged.
        Me.Result = If(result, DRAVOLIOFloatResult.None)
        Me.CloseReason = closeReason
    End Sub

End Class
End Namespace
