' Checks by reflection that the Skia frame scheduler and host runtime route painting through the
' expected private helper methods. Each probe first requires named private instance methods to
' exist, then inspects a caller's IL for direct calls to a callee in the same type. One check is
' negative: PostDispatcherInvalidate must not call RequestImmediateFrame. Passes runs the
' scheduler probe before the host runtime probe and reports any exception as failure.
Imports System
Imports System.Reflection
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host

Namespace Quality
    ''' <summary>
    ''' Verifies that the frame scheduler keeps dispatcher state ownership separate from immediate vs posted paint ownership.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFrameSchedulerDispatcherBoundaryGate
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns True only if both probes pass; the host runtime probe runs only after the
        ''' scheduler probe succeeds.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Try
                Return ProbeFrameSchedulerBoundaryShape() AndAlso ProbeHostRuntimeResizeBoundaryShape()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOFrameSchedulerDispatcherBoundaryGate), NameOf(Passes), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOFrameSchedulerDispatcherBoundaryGate.vb", 25)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Requires the scheduler's dispatcher-check, UI-thread-check and posted-frame helpers to
        ''' exist and to be reached from the immediate-frame, surface-invalidate and dispatcher-turn
        ''' paths.
        ''' </summary>
        Private Shared Function ProbeFrameSchedulerBoundaryShape() As Boolean
            Dim schedulerType As Type = GetType(DRAVOLIOSkiaFrameScheduler)
            If Not HasPrivateInstanceMethod(schedulerType, "CanPostToDispatcher") Then
                Return False
            End If

            If Not HasPrivateInstanceMethod(schedulerType, "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            If Not HasPrivateInstanceMethod(schedulerType, "RequestPostedFrame") Then
                Return False
            End If

            ' This check is negative: the posted dispatcher path must not call the immediate frame
            ' path. MethodCalls also returns False when either method is missing, so this check
            ' alone does not prove that both methods exist.
            If MethodCalls(schedulerType, "PostDispatcherInvalidate", "RequestImmediateFrame") Then
                Return False
            End If

            If Not MethodCalls(schedulerType, "RequestImmediateFrame", "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            ' RequestImmediateFrame must contain direct calls to both the UI-thread check and the
            ' posted frame request.
            If Not MethodCalls(schedulerType, "RequestImmediateFrame", "RequestPostedFrame") Then
                Return False
            End If

            If Not MethodCalls(schedulerType, "InvalidateSurfaceNow", "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            If Not MethodCalls(schedulerType, "OnDispatcherInvalidateTurn", "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Requires every resize commit path of the host runtime to call the UI-thread check, and
        ''' ScheduleResizeCommit to call RequestInvalidate.
        ''' </summary>
        Private Shared Function ProbeHostRuntimeResizeBoundaryShape() As Boolean
            Dim hostRuntimeType As Type = GetType(DRAVOLIOSkiaHostRuntime)
            If Not HasPrivateInstanceMethod(hostRuntimeType, "CanPostToSurfaceDispatcher") Then
                Return False
            End If

            If Not HasPrivateInstanceMethod(hostRuntimeType, "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            If Not MethodCalls(hostRuntimeType, "PresentResizeFrameNow", "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            If Not MethodCalls(hostRuntimeType, "CommitPendingResizeBoundary", "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            If Not MethodCalls(hostRuntimeType, "CommitPendingResize", "CanUseSurfaceOnUiThread") Then
                Return False
            End If

            If Not MethodCalls(hostRuntimeType, "ScheduleResizeCommit", "RequestInvalidate") Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Only non-public methods count; a public method with the same name is not found.
        ''' </summary>
        Private Shared Function HasPrivateInstanceMethod(targetType As Type, methodName As String) As Boolean
            Return GetPrivateInstanceMethod(targetType, methodName) IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns True when the caller's IL holds a call or callvirt (0x28 or 0x6F) whose 4-byte
        ''' operand equals the callee's metadata token. Both methods are looked up as non-public
        ''' instance methods of the same type, and a missing method yields False.
        ''' </summary>
        Private Shared Function MethodCalls(targetType As Type, callerName As String, calleeName As String) As Boolean
            Dim caller As MethodInfo = GetPrivateInstanceMethod(targetType, callerName)
            Dim callee As MethodInfo = GetPrivateInstanceMethod(targetType, calleeName)
            If caller Is Nothing OrElse callee Is Nothing Then
                Return False
            End If

            Dim body As MethodBody = caller.GetMethodBody()
            If body Is Nothing Then
                Return False
            End If

            Dim il As Byte() = body.GetILAsByteArray()
            If il Is Nothing OrElse il.Length = 0 Then
                Return False
            End If

            Dim token As Integer = callee.MetadataToken
            ' Stopping at Length - 5 leaves room for the 4-byte token after the opcode byte. IL
            ' shorter than 5 bytes is never scanned and yields False.
            For index As Integer = 0 To il.Length - 5
                Dim opCode As Byte = il(index)
                If opCode = &H28 OrElse opCode = &H6F Then
                    If System.BitConverter.ToInt32(il, index + 1) = token Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A null type or blank name returns Nothing. An overloaded name makes GetMethod throw, and
        ''' Passes turns that into a failure.
        ''' </summary>
        Private Shared Function GetPrivateInstanceMethod(targetType As Type, methodName As String) As MethodInfo
            If targetType Is Nothing OrElse String.IsNullOrWhiteSpace(methodName) Then
                Return Nothing
            End If

            Return targetType.GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic)
        End Function
    End Class
End Namespace
