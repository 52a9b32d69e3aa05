Namespace FloatRuntime

''' <summary>
''' Decides whether a float may show (and how, when its slot is taken) and whether a float may
''' close for a given reason while its shield is up. Callers hold the runtime state lock.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatPolicyEngine

    ''' <summary>
    ''' A Decision is immutable once built. Allow yields Allowed True with the given action, Reject
    ''' yields Allowed False with action Reject, and Reason is never Nothing.
    ''' </summary>
    Friend NotInheritable Class Decision
        Friend ReadOnly Property Allowed As Boolean
        Friend ReadOnly Property Action As DRAVOLIOFloatPolicyAction
        Friend ReadOnly Property Reason As String

        Friend Sub New(allowed As Boolean, action As DRAVOLIOFloatPolicyAction, reason As String)
            Me.Allowed = allowed
            Me.Action = action
            Me.Reason = If(reason, String.Empty)
        End Sub

        Friend Shared Function Allow(action As DRAVOLIOFloatPolicyAction, Optional reason As String = Nothing) As Decision
            Return New Decision(True, action, reason)
        End Function

        Friend Shared Function Reject(reason As String) As Decision
            Return New Decision(False, DRAVOLIOFloatPolicyAction.Reject, reason)
        End Function
    End Class

    ''' <summary>
    ''' Checks run in a fixed order and the first failure wins: the request, descriptor, content and
    ''' owner token; then the shield scan over all slots; then occupancy of the request's own slot
    ''' against its ShowPolicy.
    ''' </summary>
    Friend Function CanShow(state As DRAVOLIOFloatRuntimeState, resolved As DRAVOLIOFloatResolvedRequest) As Decision
        If state Is Nothing OrElse resolved Is Nothing OrElse resolved.Request Is Nothing Then
            Return Decision.Reject("Float request is missing.")
        End If

        Dim request = resolved.Request
        Dim descriptor = resolved.Descriptor
        If descriptor Is Nothing Then
            ' A Nothing FloatKey appears in the message as an empty string.
            Return Decision.Reject("Float key '" & If(request.FloatKey, String.Empty) & "' is not registered.")
        End If
        If request.Content Is Nothing Then
            Return Decision.Reject("Float content is required.")
        End If
        If descriptor.RequiresOwnerKey AndAlso request.OwnerToken.IsEmpty Then
            Return Decision.Reject("Float '" & descriptor.Key & "' requires an owner key.")
        End If

        ' A shielded float that blocks higher layers keeps unrelated floats from covering it; its
        ' own child floats may still open.
        For Each slotState In state.GetAllSlotStates()
            Dim holder = slotState.Current
            If holder Is Nothing OrElse holder.ResolvedRequest Is Nothing Then Continue For
            Dim shield = holder.ResolvedRequest.Shield
            If shield Is Nothing OrElse Not shield.IsActive OrElse Not shield.BlockHigherLayer Then Continue For
            ' A request at a strictly higher layer than an open shielded holder is rejected. The
            ' exception is when its scope is ParentFloat and its ParentHandle matches the holder's
            ' Id and Generation. Requests at the same or a lower layer pass this check.
            If IsOpenOrOpening(holder) AndAlso resolved.Layer > holder.Handle.Layer AndAlso
               Not IsChildOf(resolved, holder.Handle) Then
                Return Decision.Reject("A shielded float blocks higher layers.")
            End If
        Next

        ' Only the request's own slot is checked for occupancy. Floats in other slots matter only
        ' through the shield scan above.
        Dim current = state.GetSlotState(resolved.Slot).Current
        ' A float already closing gives up its slot; the new one takes it at once.
        If current Is Nothing OrElse Not IsOpenOrOpening(current) Then
            Return Decision.Allow(DRAVOLIOFloatPolicyAction.Allow)
        End If

        Dim sameOwner = DRAVOLIOFloatOwnerToken.Same(current.Handle.OwnerToken, request.OwnerToken)
        Dim replaceBlocked = IsReplaceBlocked(current)

        Select Case request.ShowPolicy
            Case DRAVOLIOFloatShowPolicy.ReplaceCurrent
                If replaceBlocked Then Return Decision.Reject("The current float's shield does not allow replacement.")
                Return Decision.Allow(DRAVOLIOFloatPolicyAction.Replace)

            Case DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                ' Queuing is allowed when either CanQueue or the Queueable flag is set, and the
                ' current float's shield is not consulted.
                If descriptor.CanQueue OrElse descriptor.Capabilities.HasFlag(DRAVOLIOFloatCapabilities.Queueable) Then
                    Return Decision.Allow(DRAVOLIOFloatPolicyAction.Queue, "Queued until slot " & resolved.Slot.ToString() & " is free.")
                End If
                Return Decision.Reject("Float '" & descriptor.Key & "' cannot be queued.")

            Case DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
                If replaceBlocked Then Return Decision.Reject("The current float's shield does not allow replacement.")
                ' With CloseSameOwnerThenShow, a current float from a different owner is handled
                ' as a plain Replace.
                Return Decision.Allow(If(sameOwner, DRAVOLIOFloatPolicyAction.CloseSameOwnerThenShow, DRAVOLIOFloatPolicyAction.Replace))

            Case DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                ' Only the requested key is trimmed, and the comparison is ordinal and
                ' case-sensitive. Reuse is granted without consulting the shield.
                If sameOwner AndAlso String.Equals(current.Handle.FloatKey, request.FloatKey.Trim(), StringComparison.Ordinal) Then
                    Return Decision.Allow(DRAVOLIOFloatPolicyAction.Reuse)
                End If
                If replaceBlocked Then Return Decision.Reject("The current float's shield does not allow replacement.")
                Return Decision.Allow(DRAVOLIOFloatPolicyAction.Replace)

            Case Else
                ' Any other ShowPolicy rejects the request whenever the slot holds an open,
                ' opening or requested float.
                Return Decision.Reject("Slot " & resolved.Slot.ToString() & " is occupied.")
        End Select
    End Function

    ''' <summary>
    ''' A float already closing cannot close again. While a shield is up, the session itself may
    ''' always close; other reasons need the matching Allow flag.
    ''' </summary>
    Friend Function CanClose(record As DRAVOLIOFloatLifecycleRecord,
                             reason As DRAVOLIOFloatCloseReason,
                             requestedBySession As Boolean) As Decision
        If record Is Nothing Then Return Decision.Reject("Float record is missing.")
        If record.State = DRAVOLIOFloatLifecycleState.Closing OrElse
           record.State = DRAVOLIOFloatLifecycleState.Closed OrElse
           record.State = DRAVOLIOFloatLifecycleState.Disposed Then
            Return Decision.Reject("Float is already closing.")
        End If

        Dim shield = If(record.ResolvedRequest Is Nothing, Nothing, record.ResolvedRequest.Shield)
        ' A session request bypasses the shield checks entirely, as does a record with no shield
        ' or an inactive one.
        If requestedBySession OrElse shield Is Nothing OrElse Not shield.IsActive Then
            Return Decision.Allow(DRAVOLIOFloatPolicyAction.Allow)
        End If

        Dim allowed As Boolean
        ' Reasons not listed, such as Programmatic, are always allowed even while the shield is
        ' up.
        Select Case reason
            Case DRAVOLIOFloatCloseReason.EscapeKey
                allowed = shield.AllowEscape
            Case DRAVOLIOFloatCloseReason.OutsidePointer
                allowed = shield.AllowOutsideDismiss
            Case DRAVOLIOFloatCloseReason.Replaced
                allowed = shield.AllowReplace
            Case DRAVOLIOFloatCloseReason.CloseAll
                allowed = shield.AllowCloseAll
            Case DRAVOLIOFloatCloseReason.Cancelled
                allowed = shield.AllowCancel
            Case Else
                allowed = True
        End Select

        If Not allowed Then
            Return Decision.Reject("The float's shield does not allow closing by " & reason.ToString() & ".")
        End If
        Return Decision.Allow(DRAVOLIOFloatPolicyAction.Allow)
    End Function

    ''' <summary>
    ''' A Requested float counts as occupying its slot, just like Opening and Open.
    ''' </summary>
    Private Shared Function IsOpenOrOpening(record As DRAVOLIOFloatLifecycleRecord) As Boolean
        Return record.State = DRAVOLIOFloatLifecycleState.Open OrElse
               record.State = DRAVOLIOFloatLifecycleState.Opening OrElse
               record.State = DRAVOLIOFloatLifecycleState.Requested
    End Function

    ''' <summary>
    ''' Replacement is blocked only by an active shield that lacks AllowReplace.
    ''' </summary>
    Private Shared Function IsReplaceBlocked(current As DRAVOLIOFloatLifecycleRecord) As Boolean
        Dim shield = If(current.ResolvedRequest Is Nothing, Nothing, current.ResolvedRequest.Shield)
        Return shield IsNot Nothing AndAlso shield.IsActive AndAlso Not shield.AllowReplace
    End Function

    ''' <summary>
    ''' A child needs ParentFloat scope and a parent handle matching both Id and Generation. A
    ''' handle from an earlier generation of the same Id does not count as a child.
    ''' </summary>
    Private Shared Function IsChildOf(resolved As DRAVOLIOFloatResolvedRequest, parent As DRAVOLIOFloatHandle) As Boolean
        Dim parentHandle = resolved.Request.ParentHandle
        Return resolved.Scope = DRAVOLIOFloatScope.ParentFloat AndAlso parentHandle IsNot Nothing AndAlso parent IsNot Nothing AndAlso
               parentHandle.Id = parent.Id AndAlso parentHandle.Generation = parent.Generation
    End Function

End Class

End Namespace
