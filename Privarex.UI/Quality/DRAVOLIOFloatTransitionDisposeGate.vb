' Runs a self-check of the float transition shutdown path. It uses a private frame clock and a
' throwaway lifecycle record, so no shared frame controller is created. Passes forces full motion
' and then runs three behavioural probes and one reflection probe in order, stopping at the first
' failure. The behavioural probes drive a DRAVOLIOMotionFrameClock directly through
' AdvanceScheduledAnimations and count callback invocations in local variables captured by
' lambdas. The reflection probe confirms that Shutdown and Dispose are chained across the runtime,
' coordinator and engine by scanning method IL for direct calls to the expected callee.
Imports System
Imports System.Reflection
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports Privarex.UI.Motion

Namespace Quality
    ''' <summary>
    ''' Verifies transition timing shutdown contracts without creating the product hidden frame controller singleton.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatTransitionDisposeGate
        ''' <summary>
        ''' The private constructor leaves the class usable only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns True only when every probe passes; any exception is reported to the diagnostic
        ''' silencer and counts as failure.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            ' ReducedMotionMode is global state, so the current value is captured before the
            ' probes change it.
            Dim previousReducedMotionMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionSystem.ReducedMotionMode
            Try
                ' Every probe runs under FullMotion; AndAlso short-circuits, so later probes are
                ' skipped once one returns False.
                DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion
                Return ProbeTransitionEngineShutdownCancelsRunner() AndAlso _
                    ProbeMotionClockStopsSnapshotCallbacksAfterDispose() AndAlso _
                    ProbeMotionClockSkipsUnregisteredSnapshotConsumer() AndAlso _
                    ProbeRuntimeShutdownContractShape()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOFloatTransitionDisposeGate), NameOf(Passes), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOFloatTransitionDisposeGate.vb", 30)
                Return False
            Finally
                ' Restores the captured mode on success, failure and exception alike, so the gate
                ' leaves the shared setting as it found it.
                DRAVOLIOMotionSystem.ReducedMotionMode = previousReducedMotionMode
            End Try
        End Function

        ''' <summary>
        ''' Checks that Shutdown cancels an in-flight open transition: the engine must drop it, the
        ''' clock must lose its consumer and the record must lose its transition visual. The
        ''' completion callback must never fire, even when the clock is advanced afterwards.
        ''' </summary>
        Private Shared Function ProbeTransitionEngineShutdownCancelsRunner() As Boolean
            Dim motionClock As New DRAVOLIOMotionFrameClock("float-transition-dispose")
            Dim preferredFrameRequestCount As Integer = 0
            Dim onFinishedCount As Integer = 0
            ' The first argument counts the frame requests the engine makes; the clock is a fresh
            ' instance, so its consumer count starts at zero.
            Dim engine As New DRAVOLIOFloatTransitionEngine(Sub() preferredFrameRequestCount += 1, motionClock)
            Dim record As DRAVOLIOFloatLifecycleRecord = CreateProbeRecord()

            Try
                ' Starting the open transition must register exactly one clock consumer and
                ' request at least one frame, without finishing.
                engine.RunOpenTransition(record, Sub() onFinishedCount += 1)
                If engine.ActiveTransitionCount <> 1 Then Return False
                If motionClock.ActiveConsumerCount() <> 1 Then Return False
                If onFinishedCount <> 0 Then Return False
                If preferredFrameRequestCount < 1 Then Return False

                ' Shutdown must not invoke onFinished, so cancellation is not reported as
                ' completion.
                engine.Shutdown()
                If engine.ActiveTransitionCount <> 0 Then Return False
                If motionClock.ActiveConsumerCount() <> 0 Then Return False
                If onFinishedCount <> 0 Then Return False
                If record.HasActiveTransitionVisual Then Return False

                ' A later tick proves the cancelled transition left nothing on the clock that
                ' could revive it or fire its callback late.
                motionClock.AdvanceScheduledAnimations()
                If engine.ActiveTransitionCount <> 0 Then Return False
                If motionClock.ActiveConsumerCount() <> 0 Then Return False
                If onFinishedCount <> 0 Then Return False
                Return True
            Finally
                ' The engine is disposed before the clock it was built on; both are disposed even
                ' when a check returns early.
                engine.Dispose()
                motionClock.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Verifies that disposing the clock from inside a tick stops the rest of that tick. Two
        ''' consumers are registered and the first one's tick disposes the clock; the second must
        ''' not be ticked in that pass or in any later one.
        ''' </summary>
        Private Shared Function ProbeMotionClockStopsSnapshotCallbacksAfterDispose() As Boolean
            Dim motionClock As New DRAVOLIOMotionFrameClock("float-transition-dispose-snapshot")
            Dim disposingToken As New Object()
            Dim survivingToken As New Object()
            Dim disposingEvaluateCount As Integer = 0
            Dim disposingTickCount As Integer = 0
            Dim survivingTickCount As Integer = 0
            Try
                ' Each registration takes a token, a name, a callback the checks expect to run
                ' once per Register, and a tick function that receives elapsed milliseconds.
                motionClock.Register(
                    disposingToken,
                    "dispose-during-advance-a",
                    Sub() disposingEvaluateCount += 1,
                    Function(deltaMs As Integer)
                        disposingTickCount += 1
                        ' Disposes the clock while it is iterating its consumers; the second
                        ' consumer is the one that must be skipped.
                        motionClock.Dispose()
                        Return True
                    End Function)
                ' This evaluate callback also increments disposingEvaluateCount, so the count
                ' reaches 2 after both registrations.
                motionClock.Register(
                    survivingToken,
                    "dispose-during-advance-b",
                    Sub() disposingEvaluateCount += 1,
                    Function(deltaMs As Integer)
                        survivingTickCount += 1
                        Return True
                    End Function)

                If motionClock.ActiveConsumerCount() <> 2 Then Return False
                If disposingEvaluateCount <> 2 Then Return False
                ' After disposal in mid-advance, AdvanceScheduledAnimations must return False. The
                ' probe passes only if consumers are ticked in registration order, since otherwise
                ' the surviving consumer would tick first.
                If motionClock.AdvanceScheduledAnimations() Then Return False
                If disposingTickCount <> 1 Then Return False
                If survivingTickCount <> 0 Then Return False
                If motionClock.ActiveConsumerCount() <> 0 Then Return False
                ' Disposal must not re-run the evaluate callbacks, so the count stays at 2.
                If disposingEvaluateCount <> 2 Then Return False

                ' Advancing a disposed clock must do nothing: the tick counts and the consumer
                ' count stay unchanged.
                motionClock.AdvanceScheduledAnimations()
                If disposingTickCount <> 1 Then Return False
                If survivingTickCount <> 0 Then Return False
                If motionClock.ActiveConsumerCount() <> 0 Then Return False

                Return True
            Finally
                motionClock.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Verifies that a consumer unregistered during a tick is skipped within that same tick.
        ''' </summary>
        Private Shared Function ProbeMotionClockSkipsUnregisteredSnapshotConsumer() As Boolean
            Dim motionClock As New DRAVOLIOMotionFrameClock("float-transition-unregister-snapshot")
            Dim survivingToken As New Object()
            Dim unregisteredToken As New Object()
            Dim survivingEvaluateCount As Integer = 0
            Dim survivingTickCount As Integer = 0
            Dim unregisteredTickCount As Integer = 0
            Try
                motionClock.Register(
                    survivingToken,
                    "unregister-during-advance-a",
                    Sub() survivingEvaluateCount += 1,
                    Function(deltaMs As Integer)
                        survivingTickCount += 1
                        ' Removes the second consumer before the clock reaches it. Returning False
                        ' must also end this consumer, because the consumer count has to be 0
                        ' after the advance.
                        motionClock.Unregister(unregisteredToken)
                        Return False
                    End Function)
                motionClock.Register(
                    unregisteredToken,
                    "unregister-during-advance-b",
                    Sub() survivingEvaluateCount += 1,
                    Function(deltaMs As Integer)
                        unregisteredTickCount += 1
                        Return True
                    End Function)

                If motionClock.ActiveConsumerCount() <> 2 Then Return False
                If survivingEvaluateCount <> 2 Then Return False
                ' Expected trace: the first tick runs once, the second never runs, both consumers
                ' are gone, and the evaluate count stays at the 2 set by registration.
                If motionClock.AdvanceScheduledAnimations() Then Return False
                If survivingTickCount <> 1 Then Return False
                If unregisteredTickCount <> 0 Then Return False
                If motionClock.ActiveConsumerCount() <> 0 Then Return False
                If survivingEvaluateCount <> 2 Then Return False

                Return True
            Finally
                motionClock.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Checks the shutdown chain by reflection alone. Runtime and engine must both implement
        ''' IDisposable and each named member must exist. Each link's IL must call the next
        ''' directly: runtime Shutdown to coordinator Shutdown to engine Shutdown, plus host
        ''' coordinator Dispose to runtime Dispose.
        ''' </summary>
        Private Shared Function ProbeRuntimeShutdownContractShape() As Boolean
            If Not GetType(IDisposable).IsAssignableFrom(GetType(DRAVOLIOFloatRuntime)) Then Return False
            If Not GetType(IDisposable).IsAssignableFrom(GetType(DRAVOLIOFloatTransitionEngine)) Then Return False
            If GetFriendInstanceMethod(GetType(DRAVOLIOFloatRuntime), "Shutdown") Is Nothing Then Return False
            If GetFriendInstanceMethod(GetType(DRAVOLIOFloatCoordinator), "Shutdown") Is Nothing Then Return False
            If GetFriendInstanceMethod(GetType(DRAVOLIOFloatTransitionEngine), "Shutdown") Is Nothing Then Return False
            If GetFriendInstanceProperty(GetType(DRAVOLIOFloatTransitionEngine), "ActiveTransitionCount") Is Nothing Then Return False

            ' Only direct calls in the named method's own body count; a call made through a helper
            ' method does not satisfy MethodCalls.
            If Not MethodCalls(GetType(DRAVOLIOFloatRuntime), "Shutdown", GetType(DRAVOLIOFloatCoordinator), "Shutdown") Then Return False
            If Not MethodCalls(GetType(DRAVOLIOFloatCoordinator), "Shutdown", GetType(DRAVOLIOFloatTransitionEngine), "Shutdown") Then Return False
            If Not MethodCalls(GetType(DRAVOLIOSkiaHostFloatRuntimeCoordinator), "Dispose", GetType(DRAVOLIOFloatRuntime), "Dispose") Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Builds a standalone lifecycle record for an owner-scoped, centred popup with a linear
        ''' fade.
        ''' </summary>
        Private Shared Function CreateProbeRecord() As DRAVOLIOFloatLifecycleRecord
            ' A DurationMs of 10000 keeps the fade in flight across the probe's synchronous
            ' checks; each consumer of the presentation gets its own Clone.
            Dim presentation As New DRAVOLIOFloatPresentation() With {
                .Placement = DRAVOLIOFloatPlacement.Center,
                .Transition = DRAVOLIOFloatTransitionKind.Fade,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                .DurationMs = 10000,
                .Easing = DRAVOLIOFloatEasing.Linear
            }
            Dim descriptor As New DRAVOLIOFloatDescriptor() With {
                .Key = "float-transition-dispose-probe",
                .DisplayName = "Float transition dispose probe",
                .Category = DRAVOLIOFloatCategory.Popup,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .DefaultPresentation = presentation.Clone(),
                .RequiresOwnerKey = False
            }
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = descriptor.Key,
                .OwnerKey = "float-transition-dispose-owner",
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .RequestedPresentation = presentation.Clone()
            }
            Dim resolution As DRAVOLIOFloatResolvedRequest = DRAVOLIOFloatResolvedRequest.Create(descriptor, request)
            Dim ownerToken As DRAVOLIOFloatOwnerToken = DRAVOLIOFloatOwnerToken.FromKey(request.OwnerKey)
            ' The handle's close callback always returns False; the probe never closes the float
            ' through the handle.
            Dim handle As New DRAVOLIOFloatHandle(1, 1, descriptor.Key, request.OwnerKey, ownerToken, DRAVOLIOFloatSlot.Popup, DRAVOLIOFloatLayerLevel.Interactive, DRAVOLIOFloatScope.Owner, DRAVOLIOFloatLifecycleState.Created, Function(targetHandle As DRAVOLIOFloatHandle, reason As DRAVOLIOFloatCloseReason) False)
            Return New DRAVOLIOFloatLifecycleRecord(handle, resolution)
        End Function

        ''' <summary>
        ''' Finds an instance method of either visibility. GetMethod throws AmbiguousMatchException
        ''' for an overloaded name, and Passes reports that as failure.
        ''' </summary>
        Private Shared Function GetFriendInstanceMethod(targetType As Type, methodName As String) As MethodInfo
            If targetType Is Nothing OrElse String.IsNullOrWhiteSpace(methodName) Then
                Return Nothing
            End If

            Return targetType.GetMethod(methodName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        End Function

        ''' <summary>
        ''' The property counterpart of GetFriendInstanceMethod, with the same visibility rules; a
        ''' null type or blank name returns Nothing.
        ''' </summary>
        Private Shared Function GetFriendInstanceProperty(targetType As Type, propertyName As String) As PropertyInfo
            If targetType Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
                Return Nothing
            End If

            Return targetType.GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        End Function

        ''' <summary>
        ''' Returns True when the caller's IL contains a call or callvirt whose operand equals the
        ''' callee's metadata token. It returns False when either method is missing or the caller
        ''' has no IL body.
        ''' </summary>
        Private Shared Function MethodCalls(callerType As Type, callerName As String, calleeType As Type, calleeName As String) As Boolean
            Dim caller As MethodInfo = GetFriendInstanceMethod(callerType, callerName)
            Dim callee As MethodInfo = GetFriendInstanceMethod(calleeType, calleeName)
            If caller Is Nothing OrElse callee Is Nothing Then Return False

            Dim body As MethodBody = caller.GetMethodBody()
            If body Is Nothing Then Return False

            Dim il As Byte() = body.GetILAsByteArray()
            If il Is Nothing OrElse il.Length = 0 Then Return False

            Dim token As Integer = callee.MetadataToken
            ' Scans every byte offset rather than decoding instructions; 0x28 and 0x6F are the CIL
            ' call and callvirt opcodes, each followed by a 4-byte token. Stopping at Length - 5
            ' keeps the read in range: for 10 bytes the last index is 5, which reads bytes 6 to 9.
            For index As Integer = 0 To il.Length - 5
                Dim opCode As Byte = il(index)
                If opCode = &H28 OrElse opCode = &H6F Then
                    If BitConverter.ToInt32(il, index + 1) = token Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
