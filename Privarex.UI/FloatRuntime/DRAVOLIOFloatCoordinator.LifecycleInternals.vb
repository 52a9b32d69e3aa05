' Carries the internal lifecycle of the float coordinator: opening, closing, queue draining and
' shutdown. Work is split in two. A Prepare step runs while the caller holds _state.SyncRoot and
' changes the record maps, slot state and record state. An Execute step runs outside the lock to
' attach content, touch the host, run transitions and raise callbacks. Records and sessions share
' an "Id:Generation" key across _recordsByIdentity and _sessionsByIdentity. After unlocked host
' work, the code rechecks under the lock that the same record object is still registered and not
' Closed or Disposed before going on.
Option Strict On
Option Explicit On

Namespace FloatRuntime

Partial Friend NotInheritable Class DRAVOLIOFloatCoordinator

    ''' <summary>
    ''' Carries what PrepareOpenResolvedRequest registered under the lock over to ExecuteOpenWork,
    ''' which runs after the lock is released.
    ''' </summary>
    Private NotInheritable Class OpenWork
        Friend Property Record As DRAVOLIOFloatLifecycleRecord
        Friend Property Session As DRAVOLIOFloatSession
    End Class

    ''' <summary>
    ''' Close plan built under the lock by PrepareCloseInternal and replayed outside it by
    ''' ExecuteCloseWork. ChildCloseWorks holds plans for floats scoped to this one, and each of
    ''' those can hold its own children, so one plan covers a whole subtree.
    ''' </summary>
    Private NotInheritable Class CloseWork
        Friend Property Record As DRAVOLIOFloatLifecycleRecord
        Friend Property Session As DRAVOLIOFloatSession
        ''' <summary>
        ''' When True, the slot's queue is drained after this close completes; child plans and
        ''' replacement closes leave it False.
        ''' </summary>
        Friend Property ProcessQueue As Boolean
        Friend Property QueueSlot As DRAVOLIOFloatSlot
        Friend ReadOnly Property ChildCloseWorks As New List(Of CloseWork)()
    End Class

    ''' <summary>
    ''' Must be called with _state.SyncRoot held. The record and session are registered under one
    ''' key, and the record becomes the slot's current record, before any UI work, so a policy check
    ''' made meanwhile already sees the slot taken. The handle receives RequestCloseFromHandle so it
    ''' can ask the coordinator to close it. The record leaves here in Opening and reaches Open only
    ''' when the open transition completes.
    ''' </summary>
    Private Function PrepareOpenResolvedRequest(resolved As DRAVOLIOFloatResolvedRequest) As OpenWork
        Dim handle As New DRAVOLIOFloatHandle(
            _state.NextHandleId(),
            _state.NextGeneration(),
            resolved.Request.FloatKey.Trim(),
            resolved.Request.OwnerToken.Key,
            resolved.Request.OwnerToken,
            resolved.Slot,
            resolved.Layer,
            resolved.Scope,
            DRAVOLIOFloatLifecycleState.Requested,
            AddressOf RequestCloseFromHandle)
        Dim record As New DRAVOLIOFloatLifecycleRecord(handle, resolved)
        Dim session As New DRAVOLIOFloatSession(Me, handle)
        Dim key = GetIdentityKey(handle)

        _recordsByIdentity(key) = record
        _sessionsByIdentity(key) = session
        _state.GetSlotState(resolved.Slot).Current = record
        record.SetState(DRAVOLIOFloatLifecycleState.Opening)

        Return New OpenWork() With {
            .Record = record,
            .Session = session
        }
    End Function

    ''' <summary>
    ''' Runs outside the lock. Any exception from attaching content or adding to the host is
    ''' reported, the registration is undone by CleanupFailedOpen, and the exception is rethrown. If
    ''' a close landed while content was being attached, the handle is returned without the record
    ''' being added to the host.
    ''' </summary>
    Private Function ExecuteOpenWork(work As OpenWork) As DRAVOLIOFloatHandle
        If work Is Nothing OrElse work.Record Is Nothing Then
            Return Nothing
        End If

        Try
            AttachContentSession(work.Record, work.Session)
            If Not IsRecordActive(work.Record) Then
                Return work.Record.Handle
            End If
            _host.AddRecord(work.Record)
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            CleanupFailedOpen(work)
            Throw
        End Try

        ' The host add ran unlocked, so a close may have finished meanwhile; this recheck decides
        ' between capturing focus and taking the host entry out again.
        Dim closedDuringAdd As Boolean = False
        SyncLock _state.SyncRoot
            If Not IsRecordActiveLocked(work.Record) Then
                closedDuringAdd = True
            Else
                _focusManager.CaptureForOpening(work.Record, Nothing)
            End If
        End SyncLock
        If closedDuringAdd Then
            ' The close may have removed it from the host before the add finished.
            _host.RemoveRecord(work.Record.Handle)
            Return work.Record.Handle
        End If

        ' The completion sets Open only if the record is still the registered one. OnOpened is
        ' raised outside the lock after a second check, so a close that lands between the two
        ' steps suppresses the callback.
        _transitionEngine.RunOpenTransition(
            work.Record,
            Sub()
                SyncLock _state.SyncRoot
                    If Not IsRecordActiveLocked(work.Record) Then
                        Return
                    End If
                    work.Record.SetState(DRAVOLIOFloatLifecycleState.Open)
                End SyncLock
                If IsRecordActive(work.Record) Then
                    InvokeOpenedCallback(work.Record)
                End If
            End Sub)

        Return work.Record.Handle
    End Function

    ''' <summary>
    ''' Must be called with the lock held; each item takes the next sequence number from the shared
    ''' runtime state counter.
    ''' </summary>
    Private Sub EnqueueResolvedRequest(resolved As DRAVOLIOFloatResolvedRequest)
        Dim state = _state.GetSlotState(resolved.Slot)
        Dim item As New DRAVOLIOFloatQueueItem(_state.NextQueueSequence(), resolved)
        state.Enqueue(item)
    End Sub

    ''' <summary>
    ''' Must be called with _state.SyncRoot held; Nothing means the close was not planned, either
    ''' because the record is missing or because the policy refused. An explicit result wins.
    ''' Otherwise a record without a result, or with status None, gets one derived from the reason,
    ''' and a record that already has a result keeps it and only changes its reason. For example, a
    ''' record holding Accepted that is closed with EscapeKey keeps Accepted and reports EscapeKey.
    ''' Closing still counts as active, so session calls keep working until the transition
    ''' completes.
    ''' </summary>
    Private Function PrepareCloseInternal(record As DRAVOLIOFloatLifecycleRecord,
                                          reason As DRAVOLIOFloatCloseReason,
                                          requestedBySession As Boolean,
                                          explicitResult As DRAVOLIOFloatResult,
                                          processQueue As Boolean) As CloseWork
        If record Is Nothing Then
            Return Nothing
        End If
        If Not _policy.CanClose(record, reason, requestedBySession).Allowed Then
            Return Nothing
        End If

        If explicitResult IsNot Nothing Then
            record.SetResult(explicitResult, reason)
        ElseIf record.Result Is Nothing OrElse record.Result.Status = DRAVOLIOFloatResultStatus.None Then
            record.SetResult(ResultFromCloseReason(reason), reason)
        Else
            record.CloseReason = reason
        End If
        record.SetState(DRAVOLIOFloatLifecycleState.Closing)

        Dim key = GetIdentityKey(record.Handle)
        ' The session may be missing; the plan then carries Nothing, and DetachContentSession
        ' skips session.Detach.
        Dim session As DRAVOLIOFloatSession = Nothing
        _sessionsByIdentity.TryGetValue(key, session)

        Dim work As New CloseWork() With {
            .Record = record,
            .Session = session,
            .ProcessQueue = processQueue,
            .QueueSlot = record.Handle.Slot
        }
        ' Children are planned inside the same lock, so the subtree is fixed at the moment the
        ' parent's close is decided.
        AddChildCloseWorks(work)
        Return work
    End Function

    ''' <summary>
    ''' Each child's close transition is started before the parent's, depth first. The completion
    ''' does map and slot bookkeeping under the lock and host, content and callback work outside it.
    ''' It drains the slot queue last, after the slot's current record has been cleared.
    ''' </summary>
    Private Sub ExecuteCloseWork(work As CloseWork)
        If work Is Nothing OrElse work.Record Is Nothing Then
            Return
        End If

        For Each childWork In work.ChildCloseWorks
            ExecuteCloseWork(childWork)
        Next

        _transitionEngine.RunCloseTransition(
            work.Record,
            Sub()
                SyncLock _state.SyncRoot
                    _focusManager.ReleaseForClosing(work.Record.Handle, Nothing)
                    RemoveRecordFromSlot(work.Record)
                    RemoveRecordMaps(work.Record.Handle)
                    work.Record.SetState(DRAVOLIOFloatLifecycleState.Closed)
                    ' Transition completion reaches the host outside runtime state lock.
                End SyncLock

                _host.RemoveRecord(work.Record.Handle)
                DetachContentSession(work.Record, work.Session)
                InvokeClosedCallback(work.Record)
                If work.ProcessQueue Then
                    ProcessQueueForSlotOutside(work.QueueSlot)
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Only the first call does anything: it sets _isShutdown, which later Show, Close and queue
    ''' drains check. Under the lock, each record gets SystemShutdown as its reason (keeping any
    ''' result it already had) and goes straight to Closed and Disposed with no transition. Slots,
    ''' maps and focus tracking are then cleared. Teardown of transitions, content and the host runs
    ''' afterwards outside the lock, with a separate handler for each step, so one failing float
    ''' does not stop the others from being detached and removed.
    ''' </summary>
    Friend Sub Shutdown()
        Dim records As List(Of DRAVOLIOFloatLifecycleRecord) = Nothing
        Dim sessions As New List(Of DRAVOLIOFloatSession)()

        SyncLock _state.SyncRoot
            If _isShutdown Then
                Return
            End If

            _isShutdown = True
            records = New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)
            For Each record In records
                If record Is Nothing OrElse record.Handle Is Nothing Then
                    ' A placeholder keeps sessions index-aligned with records for the teardown
                    ' loop below.
                    sessions.Add(Nothing)
                    Continue For
                End If

                Dim session As DRAVOLIOFloatSession = Nothing
                _sessionsByIdentity.TryGetValue(
                    GetIdentityKey(record.Handle), session)
                sessions.Add(session)

                Dim focusReturnHandle As Object = Nothing
                _focusManager.ReleaseForClosing(record.Handle, focusReturnHandle)

                If record.Result Is Nothing OrElse record.Result.Status = DRAVOLIOFloatResultStatus.None Then
                    record.SetResult(ResultFromCloseReason(DRAVOLIOFloatCloseReason.SystemShutdown),
                        DRAVOLIOFloatCloseReason.SystemShutdown)
                Else
                    record.CloseReason = DRAVOLIOFloatCloseReason.SystemShutdown
                End If
                ' No close transition runs during shutdown, so the record's transition visual is
                ' cleared here.
                record.ClearTransitionVisual()
                record.SetState(DRAVOLIOFloatLifecycleState.Closed)
                record.SetState(DRAVOLIOFloatLifecycleState.Disposed)
            Next

            For Each slotState In _state.GetAllSlotStates()
                If slotState Is Nothing Then
                    Continue For
                End If
                slotState.Current = Nothing
                slotState.ClearQueue()
            Next

            _recordsByIdentity.Clear()
            _sessionsByIdentity.Clear()
            _focusManager.Clear()
        End SyncLock

        Try
            _transitionEngine.Shutdown()
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOFloatCoordinator.Shutdown.Transitions")
        End Try

        ' Works from the snapshot taken inside the lock, because the maps are already empty by
        ' now.
        If records IsNot Nothing Then
            For index = 0 To records.Count - 1
                Dim record = records(index)
                Dim session As DRAVOLIOFloatSession = Nothing
                If index < sessions.Count Then
                    session = sessions(index)
                End If

                Try
                    DetachContentSession(record, session)
                Catch ex As Exception
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOFloatCoordinator.Shutdown.DetachContent")
                End Try

                Try
                    If record IsNot Nothing AndAlso record.Handle IsNot Nothing Then
                        _host.RemoveRecord(record.Handle)
                    End If
                Catch ex As Exception
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOFloatCoordinator.Shutdown.RemoveHostRecord")
                End Try
            Next
        End If

        Try
            _host.Clear()
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOFloatCoordinator.Shutdown.ClearHost")
        End Try
    End Sub

    ''' <summary>
    ''' Undoes PrepareOpenResolvedRequest after a failed open. Slot and maps are cleared under the
    ''' lock, then host removal and content detach each get their own handler so a second failure
    ''' does not replace the exception ExecuteOpenWork rethrows.
    ''' </summary>
    Private Sub CleanupFailedOpen(work As OpenWork)
        If work Is Nothing OrElse work.Record Is Nothing Then
            Return
        End If

        SyncLock _state.SyncRoot
            RemoveRecordFromSlot(work.Record)
            RemoveRecordMaps(work.Record.Handle)
            work.Record.SetState(DRAVOLIOFloatLifecycleState.Closed)
        End SyncLock

        Try
            _host.RemoveRecord(work.Record.Handle)
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        Try
            DetachContentSession(work.Record, work.Session)
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Called from PrepareCloseInternal with the lock held, and it adds only direct children. Each
    ''' child is prepared through PrepareCloseInternal, which calls back here, so grandchildren land
    ''' in the child's own plan. With A parenting B and B parenting C, A's plan holds B and B's plan
    ''' holds C. Children close with OwnerDisposed and do not drain the queue. A child the policy
    ''' refuses is left open.
    ''' </summary>
    Private Sub AddChildCloseWorks(parentWork As CloseWork)
        If parentWork Is Nothing OrElse parentWork.Record Is Nothing Then
            Return
        End If

        Dim records As New List(Of DRAVOLIOFloatLifecycleRecord)(_recordsByIdentity.Values)
        For Each record In records
            If record Is Nothing OrElse record.Handle Is Nothing Then
                Continue For
            End If
            If ReferenceEquals(record, parentWork.Record) Then
                Continue For
            End If
            If IsDirectChildOf(record, parentWork.Record.Handle) Then
                Dim childWork = PrepareCloseInternal(
                    record,
                    DRAVOLIOFloatCloseReason.OwnerDisposed,
                    False,
                    Nothing,
                    False)
                If childWork IsNot Nothing Then
                    parentWork.ChildCloseWorks.Add(childWork)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only records with ParentFloat scope whose ParentHandle matches by Id and Generation count,
    ''' so a handle from another generation does not match.
    ''' </summary>
    Private Shared Function IsDirectChildOf(candidate As DRAVOLIOFloatLifecycleRecord,
                                            parentHandle As DRAVOLIOFloatHandle) As Boolean
        If candidate Is Nothing OrElse
           candidate.ResolvedRequest Is Nothing OrElse
           candidate.ResolvedRequest.Request Is Nothing OrElse
           parentHandle Is Nothing Then
            Return False
        End If
        If candidate.ResolvedRequest.Scope <> DRAVOLIOFloatScope.ParentFloat Then
            Return False
        End If
        Return IsSameHandle(candidate.ResolvedRequest.Request.ParentHandle, parentHandle)
    End Function

    ''' <summary>
    ''' Given to every handle at creation; it goes through Close with requestedBySession False, so
    ''' that close drains the slot queue.
    ''' </summary>
    Private Function RequestCloseFromHandle(handle As DRAVOLIOFloatHandle,
                               reason As DRAVOLIOFloatCloseReason) As Boolean
        Return Close(handle, reason, False)
    End Function

    ''' <summary>
    ''' Content is required, and the exception this throws is handled by ExecuteOpenWork, which
    ''' undoes the open. Content that also implements the session-aware interface receives the
    ''' session a second time through it.
    ''' </summary>
    Private Sub AttachContentSession(record As DRAVOLIOFloatLifecycleRecord, session As DRAVOLIOFloatSession)
        Dim content As IMASFloatContent = record.ResolvedRequest.Request.Content
        If content Is Nothing Then
            Throw New InvalidOperationException("Float content is required.")
        End If
        content.AttachSession(session)
        Dim sessionAware = TryCast(content, IMASFloatSessionAware)
        If sessionAware IsNot Nothing Then
            sessionAware.AttachFloatSession(session)
        End If
    End Sub

    ''' <summary>
    ''' Runs the steps of AttachContentSession in reverse order. It accepts a missing record,
    ''' session or content, because shutdown and failed opens can call it with partial state.
    ''' </summary>
    Private Sub DetachContentSession(record As DRAVOLIOFloatLifecycleRecord, session As DRAVOLIOFloatSession)
        If record Is Nothing OrElse
           record.ResolvedRequest Is Nothing OrElse
           record.ResolvedRequest.Request Is Nothing Then
            Return
        End If

        If session IsNot Nothing Then
            session.Detach()
        End If

        Dim content As IMASFloatContent = record.ResolvedRequest.Request.Content
        If content Is Nothing Then
            Return
        End If
        Dim sessionAware = TryCast(content, IMASFloatSessionAware)
        If sessionAware IsNot Nothing Then
            sessionAware.DetachFloatSession()
        End If
        content.DetachSession()
    End Sub

    ''' <summary>
    ''' The record is already Open when this runs; callback exceptions are reported and swallowed,
    ''' so they do not change its state.
    ''' </summary>
    Private Sub InvokeOpenedCallback(record As DRAVOLIOFloatLifecycleRecord)
        If record Is Nothing OrElse
           record.ResolvedRequest Is Nothing OrElse
           record.ResolvedRequest.Request Is Nothing Then
            Return
        End If

        Dim callback = record.ResolvedRequest.Request.OnOpened
        If callback Is Nothing Then
            Return
        End If
        Try
            callback(record.Handle)
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOFloatCoordinator.OnOpened")
        End Try
    End Sub

    ''' <summary>
    ''' The arguments carry the result and reason fixed when the close was planned; callback
    ''' exceptions are reported and swallowed.
    ''' </summary>
    Private Sub InvokeClosedCallback(record As DRAVOLIOFloatLifecycleRecord)
        If record Is Nothing OrElse
           record.ResolvedRequest Is Nothing OrElse
           record.ResolvedRequest.Request Is Nothing Then
            Return
        End If

        Dim callback = record.ResolvedRequest.Request.OnClosed
        If callback Is Nothing Then
            Return
        End If
        Dim args As New DRAVOLIOFloatClosedEventArgs(record.Handle, record.Result, record.CloseReason)
        Try
            callback(args)
        Catch ex As Exception
            Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOFloatCoordinator.OnClosed")
        End Try
    End Sub

    ''' <summary>
    ''' After a replacement the slot may already hold the new float, so the slot is cleared only if
    ''' it still holds this handle.
    ''' </summary>
    Private Sub RemoveRecordFromSlot(record As DRAVOLIOFloatLifecycleRecord)
        If record Is Nothing Then
            Return
        End If

        Dim state = _state.GetSlotState(record.Handle.Slot)
        If state.Current IsNot Nothing AndAlso IsSameHandle(state.Current.Handle, record.Handle) Then
            state.Current = Nothing
        End If
    End Sub

    Private Sub RemoveRecordMaps(handle As DRAVOLIOFloatHandle)
        Dim key = GetIdentityKey(handle)
        _recordsByIdentity.Remove(key)
        _sessionsByIdentity.Remove(key)
    End Sub

    ''' <summary>
    ''' Matches by Id and Generation rather than by reference; callers hold the lock.
    ''' </summary>
    Private Function TryFindRecord(handle As DRAVOLIOFloatHandle,
                                   ByRef record As DRAVOLIOFloatLifecycleRecord) As Boolean
        record = Nothing
        If handle Is Nothing Then
            Return False
        End If
        Return _recordsByIdentity.TryGetValue(GetIdentityKey(handle), record)
    End Function

    ''' <summary>
    ''' Closing still counts as active, so session calls keep working until the close transition
    ''' finishes.
    ''' </summary>
    Private Function IsHandleActive(handle As DRAVOLIOFloatHandle) As Boolean
        If handle Is Nothing Then
            Return False
        End If
        SyncLock _state.SyncRoot
            Dim record As DRAVOLIOFloatLifecycleRecord = Nothing
            If Not TryFindRecord(handle, record) Then
                Return False
            End If
            Return record IsNot Nothing AndAlso
                   record.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso
                   record.State <> DRAVOLIOFloatLifecycleState.Disposed
        End SyncLock
    End Function

    Private Function IsRecordActive(record As DRAVOLIOFloatLifecycleRecord) As Boolean
        If record Is Nothing OrElse record.Handle Is Nothing Then
            Return False
        End If
        SyncLock _state.SyncRoot
            Return IsRecordActiveLocked(record)
        End SyncLock
    End Function

    ''' <summary>
    ''' Requires the lock. The registered entry must also be this very record object, so a record
    ''' that was removed, with another registered under the same key, reads as inactive.
    ''' </summary>
    Private Function IsRecordActiveLocked(record As DRAVOLIOFloatLifecycleRecord) As Boolean
        If record Is Nothing OrElse record.Handle Is Nothing Then
            Return False
        End If
        Dim current As DRAVOLIOFloatLifecycleRecord = Nothing
        If Not TryFindRecord(record.Handle, current) Then
            Return False
        End If
        Return ReferenceEquals(current, record) AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Closed AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Disposed
    End Function

    ''' <summary>
    ''' Opens at most one queued float per call. Each pass dequeues under the lock and stops on
    ''' shutdown, an occupied slot or an empty queue. Empty items, items the policy now refuses, and
    ''' items given any allowed action other than Allow are dropped. On Allow, the open is prepared,
    ''' and Continue Do jumps to the loop condition with shouldContinue False, which ends the loop.
    ''' The open then executes outside the lock.
    ''' </summary>
    Private Sub ProcessQueueForSlotOutside(slot As DRAVOLIOFloatSlot)
        Dim work As OpenWork
        Dim shouldContinue As Boolean
        Do
            work = Nothing
            shouldContinue = False

            SyncLock _state.SyncRoot
                If _isShutdown Then
                    Return
                End If

                Dim state = _state.GetSlotState(slot)
                If state.HasCurrent Then
                    Return
                End If

                Dim item As DRAVOLIOFloatQueueItem = Nothing
                If Not state.TryDequeue(item) Then
                    Return
                End If
                If item Is Nothing OrElse item.ResolvedRequest Is Nothing Then
                    shouldContinue = True
                    Continue Do
                End If

                Dim decision = _policy.CanShow(_state, item.ResolvedRequest)
                If Not decision.Allowed Then
                    shouldContinue = True
                    Continue Do
                End If

                If decision.Action = DRAVOLIOFloatPolicyAction.Allow Then
                    work = PrepareOpenResolvedRequest(item.ResolvedRequest)
                    Continue Do
                End If

                shouldContinue = True
            End SyncLock
        Loop While shouldContinue

        If work IsNot Nothing Then
            ExecuteOpenWork(work)
        End If
    End Sub

    ''' <summary>
    ''' Slots are copied under the lock and drained afterwards, because each drain takes the lock
    ''' itself and opens its float outside it.
    ''' </summary>
    Private Sub ProcessAllQueuesOutside()
        Dim slots As New List(Of DRAVOLIOFloatSlot)()
        SyncLock _state.SyncRoot
            For Each slotState In _state.GetAllSlotStates()
                slots.Add(slotState.Slot)
            Next
        End SyncLock

        For Each slot In slots
            ProcessQueueForSlotOutside(slot)
        Next
    End Sub

    ''' <summary>
    ''' Default result used when a close supplies none: the dismissing reasons map to Dismissed and
    ''' unlisted reasons to None.
    ''' </summary>
    Private Shared Function ResultFromCloseReason(reason As DRAVOLIOFloatCloseReason) As DRAVOLIOFloatResult
        Select Case reason
            Case DRAVOLIOFloatCloseReason.Accepted
                Return DRAVOLIOFloatResult.Accepted(Nothing)
            Case DRAVOLIOFloatCloseReason.Cancelled
                Return DRAVOLIOFloatResult.Cancelled()
            Case DRAVOLIOFloatCloseReason.Programmatic,
                 DRAVOLIOFloatCloseReason.EscapeKey,
                 DRAVOLIOFloatCloseReason.OutsidePointer,
                 DRAVOLIOFloatCloseReason.Replaced,
                 DRAVOLIOFloatCloseReason.OwnerDisposed,
                 DRAVOLIOFloatCloseReason.CloseAll,
                 DRAVOLIOFloatCloseReason.SystemShutdown
                Return DRAVOLIOFloatResult.Dismissed()
            Case DRAVOLIOFloatCloseReason.Failed
                Return DRAVOLIOFloatResult.Failed(String.Empty)
            Case Else
                Return DRAVOLIOFloatResult.None
        End Select
    End Function

    ''' <summary>
    ''' Formatting with the invariant culture makes Id 7 at generation 3 always "7:3", whatever the
    ''' thread's culture.
    ''' </summary>
    Private Shared Function GetIdentityKey(handle As DRAVOLIOFloatHandle) As String
        If handle Is Nothing Then
            Return String.Empty
        End If
        Return handle.Id.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" &
               handle.Generation.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If
        Return left.Id = right.Id AndAlso left.Generation = right.Generation
    End Function

    Private Shared Function NormalizeOwner(ownerKey As String) As String
        Return DRAVOLIOFloatOwnerToken.NormalizeKey(ownerKey)
    End Function

End Class

End Namespace
