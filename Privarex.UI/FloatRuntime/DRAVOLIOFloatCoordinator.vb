' Coordinates showing and closing floats through a registry, a policy engine, shared runtime
' state, a host, a transition engine and a focus manager. Each entry point decides under
' _state.SyncRoot, using the policy and the Prepare methods of the lifecycle internals, and then
' executes the resulting open or close work outside the lock. Session-facing methods first confirm
' that the handle still maps to a record that is not Closed or Disposed, and then forward to the
' host. After Shutdown, the entry points that check _isShutdown return a rejected, False or empty
' result.
Imports Privarex.UI.Diagnostics

Namespace FloatRuntime

Friend NotInheritable Class DRAVOLIOFloatCoordinator

    Private ReadOnly _registry As DRAVOLIOFloatRegistry
    Private ReadOnly _state As DRAVOLIOFloatRuntimeState
    Private ReadOnly _policy As DRAVOLIOFloatPolicyEngine
    Private ReadOnly _host As DRAVOLIOFloatHost
    ''' <summary>
    ''' Keyed by "Id:Generation" with ordinal comparison and guarded by _state.SyncRoot; it shares
    ''' its keys with _sessionsByIdentity.
    ''' </summary>
    Private ReadOnly _recordsByIdentity As New Dictionary(Of String, DRAVOLIOFloatLifecycleRecord)(StringComparer.Ordinal)
    Private ReadOnly _sessionsByIdentity As New Dictionary(Of String, DRAVOLIOFloatSession)(StringComparer.Ordinal)
    Private ReadOnly _transitionEngine As DRAVOLIOFloatTransitionEngine
    Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager
    ''' <summary>
    ''' Optional; when Nothing, PostToUiThreadFromSession returns False instead of posting.
    ''' </summary>
    Private ReadOnly _postToUiThread As Func(Of Action, Boolean)
    ''' <summary>
    ''' Set by Shutdown and read under _state.SyncRoot; nothing in this class resets it to False.
    ''' </summary>
    Private _isShutdown As Boolean

    ''' <summary>
    ''' Every collaborator except the UI-thread poster is required.
    ''' </summary>
    Friend Sub New(registry As DRAVOLIOFloatRegistry,
                   state As DRAVOLIOFloatRuntimeState,
                   policy As DRAVOLIOFloatPolicyEngine,
                   host As DRAVOLIOFloatHost,
                   transitionEngine As DRAVOLIOFloatTransitionEngine,
                   focusManager As DRAVOLIOFloatFocusManager,
                   Optional postToUiThread As Func(Of Action, Boolean) = Nothing)
        If registry Is Nothing Then
            Throw New ArgumentNullException(NameOf(registry))
        End If
        If state Is Nothing Then
            Throw New ArgumentNullException(NameOf(state))
        End If
        If policy Is Nothing Then
            Throw New ArgumentNullException(NameOf(policy))
        End If
        If host Is Nothing Then
            Throw New ArgumentNullException(NameOf(host))
        End If
        If transitionEngine Is Nothing Then
            Throw New ArgumentNullException(NameOf(transitionEngine))
        End If
        If focusManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(focusManager))
        End If
        _registry = registry
        _state = state
        _policy = policy
        _host = host
        _transitionEngine = transitionEngine
        _focusManager = focusManager
        _postToUiThread = postToUiThread
    End Sub

    ''' <summary>
    ''' Throwing wrapper over ShowEx: a Rejected status becomes InvalidOperationException with the
    ''' policy's reason, and every other status returns the handle its result carries.
    ''' </summary>
    Friend Function Show(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
        Dim result = ShowEx(request)
        If result Is Nothing Then
            Return Nothing
        End If
        If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            Throw New InvalidOperationException("Float show rejected: " & result.Reason)
        End If
        Return result.Handle
    End Function

    ''' <summary>
    ''' The request is resolved against the registry outside the lock, so shutdown is checked again
    ''' under the lock before asking the policy. Allow prepares the open at once, and Queue stores
    ''' the request and returns. Replace and CloseSameOwnerThenShow plan a close of the slot's
    ''' current record with reason Replaced and without draining the queue. Reuse returns the
    ''' current handle. If the slot has no current record, Replace, CloseSameOwnerThenShow and Reuse
    ''' all fall through to opening a new float.
    ''' </summary>
    Friend Function ShowEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        Dim resolvedPreview As DRAVOLIOFloatResolvedRequest
        Dim openWorkItem As OpenWork
        Dim pendingCloseWork As CloseWork
        Dim reuseHandle As DRAVOLIOFloatHandle
        Dim shouldCloseCurrent As Boolean

        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return DRAVOLIOFloatShowResult.Rejected("Float runtime is shut down.")
            End If
        End SyncLock

        resolvedPreview = DRAVOLIOFloatResolvedRequest.Create(_registry.Find(request.FloatKey), request)
        openWorkItem = Nothing
        pendingCloseWork = Nothing
        reuseHandle = Nothing
        shouldCloseCurrent = False

        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return DRAVOLIOFloatShowResult.Rejected("Float runtime is shut down.")
            End If

            Dim decision = _policy.CanShow(_state, resolvedPreview)
            If Not decision.Allowed Then
                Return DRAVOLIOFloatShowResult.Rejected(decision.Reason)
            End If

            Select Case decision.Action
                Case DRAVOLIOFloatPolicyAction.Allow
                    openWorkItem = PrepareOpenResolvedRequest(resolvedPreview)
                Case DRAVOLIOFloatPolicyAction.Queue
                    EnqueueResolvedRequest(resolvedPreview)
                    Return DRAVOLIOFloatShowResult.Queued(decision.Reason)
                Case DRAVOLIOFloatPolicyAction.Replace
                    Dim state = _state.GetSlotState(resolvedPreview.Slot)
                    If state.Current IsNot Nothing Then
                        shouldCloseCurrent = True
                        pendingCloseWork = PrepareCloseInternal(state.Current, DRAVOLIOFloatCloseReason.Replaced, False, Nothing, False)
                    End If
                Case DRAVOLIOFloatPolicyAction.CloseSameOwnerThenShow
                    Dim state = _state.GetSlotState(resolvedPreview.Slot)
                    If state.Current IsNot Nothing Then
                        shouldCloseCurrent = True
                        pendingCloseWork = PrepareCloseInternal(state.Current, DRAVOLIOFloatCloseReason.Replaced, False, Nothing, False)
                    End If
                Case DRAVOLIOFloatPolicyAction.Reuse
                    Dim state = _state.GetSlotState(resolvedPreview.Slot)
                    If state.Current IsNot Nothing Then
                        reuseHandle = state.Current.Handle
                    End If
                Case Else
                    Return DRAVOLIOFloatShowResult.Rejected("Unsupported policy action: " & decision.Action.ToString())
            End Select
        End SyncLock

        If reuseHandle IsNot Nothing Then
            Return DRAVOLIOFloatShowResult.Reused(reuseHandle)
        End If

        ' The policy refused to close the current float, so the new one is not opened over it.
        If shouldCloseCurrent AndAlso pendingCloseWork Is Nothing Then
            Return DRAVOLIOFloatShowResult.Rejected("Current Float could not be closed for replacement.")
        End If

        If pendingCloseWork IsNot Nothing Then
            ExecuteCloseWork(pendingCloseWork)
        End If

        ' Replacement path: the open is prepared only after the old close has started, with a
        ' fresh shutdown check. If the old close completes later, RemoveRecordFromSlot leaves the
        ' new record in the slot because the handles differ.
        If openWorkItem Is Nothing Then
            SyncLock _state.SyncRoot
                If _isShutdown Then
                    Return DRAVOLIOFloatShowResult.Rejected("Float runtime is shut down.")
                End If
                openWorkItem = PrepareOpenResolvedRequest(resolvedPreview)
            End SyncLock
        End If

        ' If the open fails, the failed open is undone and its exception propagates to the caller.
        Return DRAVOLIOFloatShowResult.Opened(ExecuteOpenWork(openWorkItem))
    End Function

    ''' <summary>
    ''' Returns True once a close was prepared and executed. It returns False for a null handle,
    ''' shutdown, an unknown handle or a policy refusal. On completion the close drains the slot
    ''' queue, so the next queued float may open.
    ''' </summary>
    Friend Function Close(handle As DRAVOLIOFloatHandle,
                          reason As DRAVOLIOFloatCloseReason,
                          requestedBySession As Boolean) As Boolean
        If handle Is Nothing Then
            Return False
        End If

        Dim work As CloseWork = Nothing
        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return False
            End If

            Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(handle, record) Then
                Return False
            End If

            work = PrepareCloseInternal(record, reason, requestedBySession, Nothing, True)
        End SyncLock

        If work Is Nothing Then
            Return False
        End If

        ExecuteCloseWork(work)
        Return True
    End Function

    ''' <summary>
    ''' The session's result overrides any result already on the record, and the policy is asked
    ''' with requestedBySession True.
    ''' </summary>
    Friend Sub CompleteFromSession(handle As DRAVOLIOFloatHandle,
                                   result As DRAVOLIOFloatResult,
                                   closeReason As DRAVOLIOFloatCloseReason)
        If handle Is Nothing Then
            Return
        End If

        Dim work As CloseWork = Nothing
        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return
            End If

            Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(handle, record) Then
                Return
            End If

            work = PrepareCloseInternal(record, closeReason, True, result, True)
        End SyncLock

        If work IsNot Nothing Then
            ExecuteCloseWork(work)
        End If
    End Sub

    Friend Function GetAvailableBoundsPxFromSession(handle As DRAVOLIOFloatHandle) As SkiaSharp.SKRect
        If Not IsHandleActive(handle) Then
            Return SkiaSharp.SKRect.Empty
        End If
        Return _host.AvailableBoundsPx
    End Function

    Friend Function TryGetBoundsPxFromSession(handle As DRAVOLIOFloatHandle,
                                              ByRef boundsPx As SkiaSharp.SKRect) As Boolean
        boundsPx = SkiaSharp.SKRect.Empty
        If Not IsHandleActive(handle) Then
            Return False
        End If
        Return _host.TryGetBoundsPx(handle, boundsPx)
    End Function

    ''' <summary>
    ''' Rejects empty rectangles and any whose width or height is 1 pixel or less: 1 by 200 is
    ''' refused, while 2 by 200 goes to the host.
    ''' </summary>
    Friend Function TrySetBoundsPxFromSession(handle As DRAVOLIOFloatHandle,
                                              boundsPx As SkiaSharp.SKRect) As Boolean
        If Not IsHandleActive(handle) Then
            Return False
        End If
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
            Return False
        End If
        Return _host.TrySetBoundsPx(handle, boundsPx)
    End Function

    Friend Sub RequestInvalidateFromSession(handle As DRAVOLIOFloatHandle)
        If Not IsHandleActive(handle) Then
            Return
        End If
        _host.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Returns False when there is no action, the handle is inactive or no poster was supplied. An
    ''' exception from the poster also gives False and is reported under diagnosticName, or under a
    ''' default name when that is Nothing.
    ''' </summary>
    Friend Function PostToUiThreadFromSession(handle As DRAVOLIOFloatHandle,
                                              action As Action,
                                              diagnosticName As String) As Boolean
        If action Is Nothing Then
            Return False
        End If
        If Not IsHandleActive(handle) Then
            Return False
        End If
        If _postToUiThread Is Nothing Then
            Return False
        End If
        Try
            Return _postToUiThread(action)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
            If(diagnosticName, "DRAVOLIOFloatCoordinator.PostToUiThreadFromSession"))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing resets the shield to a clone of the None options; otherwise a clone of the caller's
    ''' options is stored.
    ''' </summary>
    Friend Sub SetShieldFromSession(handle As DRAVOLIOFloatHandle, options As DRAVOLIOFloatShieldOptions)
        If handle Is Nothing Then
            Return
        End If

        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return
            End If
            Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(handle, record) Then
                Return
            End If
            If record.ResolvedRequest Is Nothing Then
                Return
            End If
            record.ResolvedRequest.Shield = If(options Is Nothing,
                DRAVOLIOFloatShieldOptions.None.Clone(),
                options.Clone())
        End SyncLock
    End Sub

    ''' <summary>
    ''' Opening counts as open and Closing does not, unlike IsHandleActive, which accepts every
    ''' state except Closed and Disposed.
    ''' </summary>
    Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
        If handle Is Nothing Then
            Return False
        End If

        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(handle, record) Then
                Return False
            End If
            Return record.State = DRAVOLIOFloatLifecycleState.Open OrElse record.State = DRAVOLIOFloatLifecycleState.Opening
        End SyncLock
    End Function

    ''' <summary>
    ''' All matching records are planned inside one lock, then executed. Each plan skips queue
    ''' draining, so all slot queues are drained once at the end. An empty owner token closes
    ''' nothing. The count includes only records the policy agreed to close.
    ''' </summary>
    Friend Function CloseByOwner(ownerKey As String, reason As DRAVOLIOFloatCloseReason) As Integer
        Dim ownerToken = DRAVOLIOFloatOwnerToken.FromKey(ownerKey)
        If ownerToken.IsEmpty Then
            Return 0
        End If

        Dim closedCount = 0
        Dim works As New List(Of CloseWork)()

        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return 0
            End If

            Dim records As New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)
            For Each record In records
                If record Is Nothing OrElse record.Handle Is Nothing Then
                    Continue For
                End If
                If DRAVOLIOFloatOwnerToken.Same(record.Handle.OwnerToken, ownerToken) Then
                    Dim work = PrepareCloseInternal(record, reason, False, Nothing, False)
                    If work IsNot Nothing Then
                        works.Add(work)
                        closedCount += 1
                    End If
                End If
            Next
        End SyncLock

        For Each work In works
            ExecuteCloseWork(work)
        Next

        ProcessAllQueuesOutside()
        Return closedCount
    End Function

End Class

End Namespace
