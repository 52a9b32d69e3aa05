' Runs a fixed set of self-checks on how controls hand work to the UI thread. The checks confirm
' that work goes through the post delegate on DRAVOLIOControlRuntimeServices, or on
' DRAVOLIOScrollRepeatClock, and not through a captured SynchronizationContext. They also confirm
' that rejected, detached, rebound or disposed posts are dropped. Passes chains eight probes with
' AndAlso, and each one runs inside RunWithoutStrictSwallowThrows, which relaxes the silencer
' flags, turns an escaping exception into False and restores the flags. Probes build controls
' around fake post delegates that count, hold or reject actions, then use reflection helpers to
' set or read private fields and to fire the private OnTimer without waiting on a real timer.
Imports System
Imports System.Reflection
Imports System.Threading
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.SkiaScroll
Imports SkiaSharp

Namespace Quality
    ''' <summary>
    ''' Holds only shared members. Every check returns False on failure, so callers get a single yes
    ''' or no and diagnostics come from the silencer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOfficialDispatcherAsyncCompletionGate

        ''' <summary>
        ''' Private so the class cannot be instantiated; all entry goes through the shared Passes.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' AndAlso short-circuits, so once a probe returns False or throws, the probes after it do
        ''' not run. Probe order therefore only matters for which failure is reported first.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return RunWithoutStrictSwallowThrows(AddressOf ProbeRuntimeServicesRejectsUnavailableDispatcherWithoutRunningAction) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeFileSystemAsyncOwnersDoNotCaptureUiContextFallback) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeDataGridDataViewChangesUseOfficialDispatcher) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeDataGridDataViewChangesDropAfterRuntimeDetach) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeDataGridDataViewChangesDropStalePostAfterRuntimeRebind) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeDataGridDataViewChangesDropStalePostAfterDispose) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeScrollRepeatOfficialDispatcherRejectionDoesNotUseCapturedContext) AndAlso
                   RunWithoutStrictSwallowThrows(AddressOf ProbeScrollRepeatCallbackExceptionStopsWithoutEscaping)
        End Function

        ''' <summary>
        ''' The silencer flags are shared global state. They are saved before the probe and put back
        ''' in Finally, so a probe that throws cannot leave the rest of the program running with the
        ''' relaxed settings.
        ''' </summary>
        Private Shared Function RunWithoutStrictSwallowThrows(probe As Func(Of Boolean)) As Boolean
            Dim previous As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
            Dim previousLifecycle As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
            Dim previousTrace As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions
            Try
                ' Probes deliberately provoke swallowed and lifecycle-breaking exceptions. With
                ' these flags left True, those exceptions would be thrown instead of recorded, and
                ' the probe would abort instead of reaching its checks.
                DRAVOLIOExceptionSilencer.ThrowOnSwallowedException = False
                DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException = False
                DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions = True
                Return probe.Invoke()
            Catch ex As Exception
                ' Any exception that escapes a probe, including the MissingFieldException or
                ' MissingMethodException raised by the reflection helpers, is recorded as a
                ' diagnostic and counted as a failed check rather than propagated.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOOfficialDispatcherAsyncCompletionGate), NameOf(RunWithoutStrictSwallowThrows))
                Return False
            Finally
                DRAVOLIOExceptionSilencer.ThrowOnSwallowedException = previous
                DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException = previousLifecycle
                DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions = previousTrace
            End Try
        End Function

        ''' <summary>
        ''' Checks two cases: services with no post delegate, and services whose delegate returns
        ''' False. In both, PostToUiThread must return False and must not run the action by some
        ''' other route.
        ''' </summary>
        Private Shared Function ProbeRuntimeServicesRejectsUnavailableDispatcherWithoutRunningAction() As Boolean
            Dim callbackInvoked As Boolean = False

            ' The fourth constructor argument, the post delegate, is Nothing here. That leaves
            ' PostToUiThread no way to deliver the action.
            Dim noDispatcher As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Nothing,
                Nothing)

            If noDispatcher.PostToUiThread(Sub() callbackInvoked = True, "Gate.NoDispatcher") Then Return False
            If callbackInvoked Then Return False

            ' This time the post delegate exists but refuses every action. A True result, or a run
            ' callback, would mean PostToUiThread fell back to another path.
            Dim rejectedDispatcher As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Function(action As Action) False,
                Nothing)

            If rejectedDispatcher.PostToUiThread(Sub() callbackInvoked = True, "Gate.RejectedDispatcher") Then Return False
            If callbackInvoked Then Return False

            ' Exercises the explicit drop-reporting path once, so the recording call itself must
            ' not throw. Reaching this line always yields True.
            DRAVOLIOControlRuntimeServices.ReportDroppedUiPostWithoutFallback(
                "Gate.DroppedUiPost",
                "Gate intentionally verifies that a rejected UI post is recorded instead of fallback-posted.")
            Return True
        End Function

        ''' <summary>
        ''' Passes only when neither type declares a private instance field named _uiContext.
        ''' </summary>
        Private Shared Function ProbeFileSystemAsyncOwnersDoNotCaptureUiContextFallback() As Boolean
            Return HasNoInstanceField(GetType(DRAVOLIOFileBrowser), "_uiContext") AndAlso
                   HasNoInstanceField(GetType(DRAVOLIOFileExplorerCoordinator), "_uiContext")
        End Function

        Private Shared Function HasNoInstanceField(targetType As Type, fieldName As String) As Boolean
            ' A missing type counts as failure, so a Nothing argument never passes by accident.
            If targetType Is Nothing Then Return False
            Return targetType.GetField(
                fieldName,
                BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing
        End Function

        ''' <summary>
        ''' A grid change made on a worker thread must produce exactly one post through the
        ''' delegate, and the posted work must not have run before that delegate runs it.
        ''' </summary>
        Private Shared Function ProbeDataGridDataViewChangesUseOfficialDispatcher() As Boolean
            Dim postCount As Integer = 0
            Dim capturedAction As Action = Nothing
            Dim dispatcherPostCount As Integer = 0

            Dim grid As New DRAVOLIODataGrid()
            Dim services As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Function(action As Action) As Boolean
                    postCount += 1
                    capturedAction = Sub()
                                         dispatcherPostCount += 1
                                         If action IsNot Nothing Then action.Invoke()
                                     End Sub
                    Return True
                End Function,
                Nothing)
            grid.BindControlRuntimeServices(services)

            Dim workerException As Exception = Nothing
            ' The change happens on a separate thread, so a grid that ran its refresh inline or on
            ' a captured context would show up as a wrong count.
            Dim worker As New Thread(Sub()
                                         Try
                                             grid.DataView.AddColumn("Name", "Name")
                                         Catch ex As Exception
                                             workerException = ex
                                         End Try
                                     End Sub)
            worker.Start()
            worker.Join()

            ' Rethrown on the calling thread so the wrapper records it; otherwise a worker failure
            ' would only surface as a confusing count mismatch.
            If workerException IsNot Nothing Then
                Throw workerException
            End If

            ' Expected state after the worker: one post made (postCount 1), nothing run yet
            ' (dispatcherPostCount 0), and an action held for later.
            If postCount <> 1 Then Return False
            If dispatcherPostCount <> 0 Then Return False
            If capturedAction Is Nothing Then Return False

            ' Simulates the UI thread draining its queue. The count must move from 0 to 1, proving
            ' the posted work is the grid's real refresh path.
            capturedAction.Invoke()
            Return dispatcherPostCount = 1
        End Function

        ''' <summary>
        ''' After services are unbound with Nothing, further DataView changes must neither post nor
        ''' touch grid state.
        ''' </summary>
        Private Shared Function ProbeDataGridDataViewChangesDropAfterRuntimeDetach() As Boolean
            Dim postCount As Integer = 0
            Dim grid As New DRAVOLIODataGrid()
            Dim services As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Function(action As Action) As Boolean
                    postCount += 1
                    ' This delegate runs the action inline, so the first AddColumn both posts and
                    ' refreshes. The count of 1 establishes the baseline.
                    If action IsNot Nothing Then action.Invoke()
                    Return True
                End Function,
                Nothing)

            grid.BindControlRuntimeServices(services)
            grid.DataView.AddColumn("Name", "Name")
            If postCount <> 1 Then Return False

            grid.BindControlRuntimeServices(Nothing)
            ' The value 42 is a sentinel in a private field. The probe treats any change to it as
            ' evidence that a refresh ran after detach.
            SetPrivateInteger(grid, "_hoverHeaderColumnIndex", 42)
            ' With no services bound, this change must be dropped. postCount must stay 1 and the
            ' sentinel must stay 42.
            grid.DataView.AddRow(New Object() {"Ada"})

            Return postCount = 1 AndAlso
                   ReadPrivateInteger(grid, "_hoverHeaderColumnIndex") = 42
        End Function

        ''' <summary>
        ''' A post made under the first services and run after a detach and a rebind is stale. It
        ''' must do nothing, and the rebind must not be poisoned: the next change posts through the
        ''' second services.
        ''' </summary>
        Private Shared Function ProbeDataGridDataViewChangesDropStalePostAfterRuntimeRebind() As Boolean
            Dim postCount As Integer = 0
            Dim rebindRefreshCount As Integer = 0
            Dim capturedAction As Action = Nothing
            Dim grid As New DRAVOLIODataGrid()

            Dim firstServices As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Function(action As Action) As Boolean
                    postCount += 1
                    ' Holds the action without running it, so it is still pending when the grid is
                    ' detached and rebound.
                    capturedAction = action
                    Return True
                End Function,
                Nothing)

            Dim secondServices As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Function(action As Action) As Boolean
                    ' rebindRefreshCount counts posts through the second services. It must stay 0
                    ' until a fresh change happens after the rebind.
                    rebindRefreshCount += 1
                    If action IsNot Nothing Then action.Invoke()
                    Return True
                End Function,
                Nothing)

            grid.BindControlRuntimeServices(firstServices)
            grid.DataView.AddColumn("Name", "Name")
            If postCount <> 1 OrElse capturedAction Is Nothing Then Return False

            grid.BindControlRuntimeServices(Nothing)
            grid.BindControlRuntimeServices(secondServices)
            SetPrivateInteger(grid, "_hoverHeaderColumnIndex", 42)
            ' Runs the stale post from the first binding. The sentinel check below expects it to
            ' leave grid state alone, and the count check expects it not to re-post through the
            ' new services.
            capturedAction.Invoke()

            If ReadPrivateInteger(grid, "_hoverHeaderColumnIndex") <> 42 Then Return False
            If rebindRefreshCount <> 0 Then Return False

            ' A change made after the rebind must post exactly once through the second services,
            ' moving rebindRefreshCount from 0 to 1.
            grid.DataView.AddRow(New Object() {"Ada"})

            Return rebindRefreshCount = 1
        End Function

        ''' <summary>
        ''' A post that is still pending when the grid is disposed must become a no-op when it later
        ''' runs.
        ''' </summary>
        Private Shared Function ProbeDataGridDataViewChangesDropStalePostAfterDispose() As Boolean
            Dim postCount As Integer = 0
            Dim capturedAction As Action = Nothing

            Dim grid As New DRAVOLIODataGrid()
            Dim services As New DRAVOLIOControlRuntimeServices(
                Function() Nothing,
                Function() SKSizeI.Empty,
                Nothing,
                Function(action As Action) As Boolean
                    postCount += 1
                    capturedAction = action
                    Return True
                End Function,
                Nothing)

            grid.BindControlRuntimeServices(services)
            grid.DataView.AddColumn("Name", "Name")
            If postCount <> 1 OrElse capturedAction Is Nothing Then Return False

            SetPrivateInteger(grid, "_hoverHeaderColumnIndex", 42)
            ' Dispose happens between the post and its execution, which is the order a real
            ' dispatcher queue can produce.
            grid.Dispose()
            capturedAction.Invoke()

            Return ReadPrivateInteger(grid, "_hoverHeaderColumnIndex") = 42
        End Function

        Private Shared Function ProbeScrollRepeatOfficialDispatcherRejectionDoesNotUseCapturedContext() As Boolean
            ' These lookups only confirm that the clock still has the members this probe reasons
            ' about. If any is missing, the probe fails instead of passing vacuously.
            Dim contextField As FieldInfo = GetType(DRAVOLIOScrollRepeatClock).GetField(
                "_context",
                BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim requiredField As FieldInfo = GetType(DRAVOLIOScrollRepeatClock).GetField(
                "_officialDispatcherRequired",
                BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim fallbackMethod As MethodInfo = GetType(DRAVOLIOScrollRepeatClock).GetMethod(
                "TryPostToCapturedContextFallback",
                BindingFlags.Instance Or BindingFlags.NonPublic)
            If contextField Is Nothing Then Return False
            If requiredField Is Nothing Then Return False
            If fallbackMethod Is Nothing Then Return False

            ' The current context is restored in Finally, because this probe replaces it for the
            ' calling thread.
            Dim previousContext As SynchronizationContext = SynchronizationContext.Current
            Dim dispatcherContext As New RecordingSynchronizationContext()
            Dim dispatcherCallbackCount As Integer = 0
            Dim rejectedDispatcherCount As Integer = 0
            Try
                ' Installs a context that only counts posts. A clock built after this point can
                ' capture it, and any post it makes is visible in PostCount.
                SynchronizationContext.SetSynchronizationContext(dispatcherContext)

                Using repeatClock As New DRAVOLIOScrollRepeatClock(
                    Sub() dispatcherCallbackCount += 1,
                    15,
                    Nothing)

                    ' Forces the running flag and calls OnTimer directly, so the pulse happens at
                    ' once and does not depend on a real timer.
                    SetPrivateBoolean(repeatClock, "_running", True)
                    InvokePrivateTimerPulse(repeatClock)

                    If Not repeatClock.IsRunning Then Return False
                    ' With no post delegate, the single pulse must reach the captured context
                    ' exactly once. The callback must not have run, since the recording context
                    ' never executes what it receives.
                    If dispatcherContext.PostCount <> 1 Then Return False
                    If dispatcherCallbackCount <> 0 Then Return False
                End Using

                ' Clears the count so the second clock's check starts at 0.
                dispatcherContext.Reset()

                Using rejectedRepeatClock As New DRAVOLIOScrollRepeatClock(
                    Sub() dispatcherCallbackCount += 1,
                    15,
                    Function(action As Action) As Boolean
                        rejectedDispatcherCount += 1
                        Return False
                    End Function)

                    SetPrivateBoolean(rejectedRepeatClock, "_running", True)
                    InvokePrivateTimerPulse(rejectedRepeatClock)

                    ' With a delegate that rejects, the pulse must try the delegate once, post
                    ' nothing to the captured context, run no callback, and stop the clock.
                    If rejectedDispatcherCount <> 1 Then Return False
                    If dispatcherCallbackCount <> 0 Then Return False
                    If dispatcherContext.PostCount <> 0 Then Return False
                    If rejectedRepeatClock.IsRunning Then Return False
                End Using

                Return True
            Finally
                ' Runs even on early Return False, so the thread never keeps the recording
                ' context.
                SynchronizationContext.SetSynchronizationContext(previousContext)
            End Try
        End Function

        ''' <summary>
        ''' A callback that throws while the delegate runs it inline must be contained. The clock
        ''' must stop with no pending callback left, and no exception may reach the caller.
        ''' </summary>
        Private Shared Function ProbeScrollRepeatCallbackExceptionStopsWithoutEscaping() As Boolean
            Dim callbackCount As Integer = 0
            Dim rejectedDispatcherCount As Integer = 0

            Using repeatClock As New DRAVOLIOScrollRepeatClock(
                Sub()
                    callbackCount += 1
                    ' If this exception escaped OnTimer, the reflection call would rethrow it and
                    ' the wrapper would report the probe as failed.
                    Throw New InvalidOperationException("Gate verifies scroll-repeat callback exceptions stay inside the input boundary.")
                End Sub,
                15,
                Function(action As Action) As Boolean
                    rejectedDispatcherCount += 1
                    If action IsNot Nothing Then
                        action.Invoke()
                    End If

                    Return True
                End Function)

                SetPrivateBoolean(repeatClock, "_running", True)
                InvokePrivateTimerPulse(repeatClock)

                If rejectedDispatcherCount <> 1 Then Return False
                If callbackCount <> 1 Then Return False
                ' After the failed callback, the clock must be stopped and its private pending
                ' flag cleared. A set pending flag could otherwise block later pulses.
                If repeatClock.IsRunning Then Return False
                If ReadPrivateBoolean(repeatClock, "_callbackPending") Then Return False
            End Using

            Return True
        End Function

        ''' <summary>
        ''' These reflection helpers throw when a member is absent rather than returning a default.
        ''' A renamed field therefore fails the probe instead of letting it read or write the wrong
        ''' thing.
        ''' </summary>
        Private Shared Sub SetPrivateBoolean(instance As Object,
                                             fieldName As String,
                                             value As Boolean)
            Dim field As FieldInfo = instance.GetType().GetField(
                fieldName,
                BindingFlags.Instance Or BindingFlags.NonPublic)
            If field Is Nothing Then Throw New MissingFieldException(instance.GetType().FullName, fieldName)
            field.SetValue(instance, value)
        End Sub

        Private Shared Sub InvokePrivateTimerPulse(instance As Object)
            Dim method As MethodInfo = instance.GetType().GetMethod(
                "OnTimer",
                BindingFlags.Instance Or BindingFlags.NonPublic)
            If method Is Nothing Then Throw New MissingMethodException(instance.GetType().FullName, "OnTimer")
            ' In Visual Basic, New Object(0) {} has upper bound 0, so it is a one-element array
            ' holding Nothing. The call passes a single null argument to OnTimer.
            method.Invoke(instance, New Object(0) {})
        End Sub

        Private Shared Sub SetPrivateInteger(instance As Object,
                                             fieldName As String,
                                             value As Integer)
            Dim field As FieldInfo = instance.GetType().GetField(
                fieldName,
                BindingFlags.Instance Or BindingFlags.NonPublic)
            If field Is Nothing Then Throw New MissingFieldException(instance.GetType().FullName, fieldName)
            field.SetValue(instance, value)
        End Sub

        Private Shared Function ReadPrivateBoolean(instance As Object,
                                                   fieldName As String) As Boolean
            Dim field As FieldInfo = instance.GetType().GetField(
                fieldName,
                BindingFlags.Instance Or BindingFlags.NonPublic)
            If field Is Nothing Then Throw New MissingFieldException(instance.GetType().FullName, fieldName)
            ' DirectCast unboxes the field value. It throws if the field is not actually a
            ' Boolean, and the wrapper turns that into a failure.
            Return DirectCast(field.GetValue(instance), Boolean)
        End Function

        Private Shared Function ReadPrivateInteger(instance As Object,
                                                   fieldName As String) As Integer
            Dim field As FieldInfo = instance.GetType().GetField(
                fieldName,
                BindingFlags.Instance Or BindingFlags.NonPublic)
            If field Is Nothing Then Throw New MissingFieldException(instance.GetType().FullName, fieldName)
            Return DirectCast(field.GetValue(instance), Integer)
        End Function

        ''' <summary>
        ''' Stands in for a UI context during the scroll-repeat probe. Post only counts calls and
        ''' never runs the callback, so anything sent here stays unexecuted.
        ''' </summary>
        Private NotInheritable Class RecordingSynchronizationContext
            Inherits SynchronizationContext

            Private _postCount As Integer

            Friend ReadOnly Property PostCount As Integer
                Get
                    Return _postCount
                End Get
            End Property

            Friend Sub Reset()
                _postCount = 0
            End Sub

            Public Overrides Sub Post(d As SendOrPostCallback,
                                      state As Object)
                ' Interlocked keeps the count exact even if Post is called from a thread other
                ' than the one that reads PostCount.
                Interlocked.Increment(_postCount)
            End Sub

        End Class

    End Class

End Namespace
