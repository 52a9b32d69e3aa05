' Checks that two motion frame clocks stay isolated when both have live consumers: advancing one
' clock must tick only its own consumers, while the other clock's counters and consumer count stay
' unchanged. Passes runs three probes in order and stops at the first failure. The first probe
' registers directly on the clocks. The second uses timeline runners whose control owners resolve
' their clock through runtime services. The third uses a runner for a plain object owner that is
' given its clock explicitly. The process reduced-motion mode is forced to full motion for the run
' and restored in Finally, and each probe disposes what it created in its own Finally.
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming

Namespace Quality
''' <summary>
''' Production evidence that multiple owner hosts, each with its own
''' <see cref="DRAVOLIOMotionFrameClock"/>, remain isolated at the owner callback layer.
''' It probes both the direct clock API and the explicit control host-resolution path.
''' </summary>
Friend NotInheritable Class DRAVOLIOMultiWindowMotionIsolationGate
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An exception is logged as diagnostic-only and reported as False. The saved mode is restored
    ''' however the function exits.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Dim originalMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionSystem.ReducedMotionMode
        Try
            DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion

            Return ProbeDirectClockIsolation() AndAlso
                   ProbeControlRuntimeClockResolution() AndAlso
                   ProbeExplicitClockRouteForNonControlOwners()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                      NameOf(DRAVOLIOMultiWindowMotionIsolationGate),
                                                      NameOf(Passes),
                                                      "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOMultiWindowMotionIsolationGate.vb",
                                                      35)
            Return False
        Finally
            DRAVOLIOMotionSystem.ReducedMotionMode = originalMode
        End Try
    End Function

    ''' <summary>
    ''' This minimal concrete control lets a runner resolve its clock through the DRAVOLIOControlBase
    ''' runtime services without a window or any rendering.
    ''' </summary>
    Private NotInheritable Class MotionProbeControl
        Inherits DRAVOLIOControlBase

        ''' <summary>
        ''' A Nothing name is stored as an empty string.
        ''' </summary>
        Friend Sub New(name As String)
            Me.Name = If(name, String.Empty)
        End Sub

        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SkiaSharp.SKRect)
            ' No rendering is required for this headless probe.
        End Sub
    End Class

    ''' <summary>
    ''' Single-consumer form of the pressure check. The clocks are not in Using blocks, so Finally
    ''' disposes both of them.
    ''' </summary>
    Private Shared Function ProbeDirectClockIsolation() As Boolean
        Dim hostA As New DRAVOLIOMotionFrameClock("multi-window-direct-a")
        Dim hostB As New DRAVOLIOMotionFrameClock("multi-window-direct-b")
        Dim ownerA As New Object()
        Dim ownerB As New Object()
        Dim firstCompletes As Integer = 0
        Dim secondCompletes As Integer = 0
        Dim firstTicks As Integer = 0
        Dim secondTicks As Integer = 0

        Try
            hostA.Register(ownerA, "probe-a", Sub() firstCompletes += 1,
                           Function(deltaMs As Integer)
                               firstTicks += 1
                               Return True
                           End Function)
            hostB.Register(ownerB, "probe-b", Sub() secondCompletes += 1,
                           Function(deltaMs As Integer)
                               secondTicks += 1
                               Return True
                           End Function)

            If hostA.ActiveConsumerCount() <> 1 Then Return False
            If hostB.ActiveConsumerCount() <> 1 Then Return False
            ' The advance's Boolean result is ignored here and only the counters decide.
            ' Afterwards the first consumer has ticked once and its parameterless callback has
            ' fired at least twice, once at registration and once for the advance. The second side
            ' stays at zero ticks and one call.
            hostA.AdvanceScheduledAnimations()
            If firstTicks <> 1 Then Return False
            If secondTicks <> 0 Then Return False
            If firstCompletes < 2 Then Return False
            If secondCompletes <> 1 Then Return False

            If hostA.ActiveConsumerCount() <> 1 Then Return False
            If hostB.ActiveConsumerCount() <> 1 Then Return False
            Return True
        Finally
            hostA.Dispose()
            hostB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Each runner is created with Nothing as its clock, so it must find a clock through its
    ''' control owner's runtime services. Each control is wired to a different clock, and a consumer
    ''' count of 1 on each clock shows where each runner registered.
    ''' </summary>
    Private Shared Function ProbeControlRuntimeClockResolution() As Boolean
        Dim hostA As New DRAVOLIOMotionFrameClock("multi-window-control-a")
        Dim hostB As New DRAVOLIOMotionFrameClock("multi-window-control-b")
        Dim controlA As New MotionProbeControl("control-a")
        Dim controlB As New MotionProbeControl("control-b")
        Dim firstTicks As Integer = 0
        Dim secondTicks As Integer = 0
        Dim firstCompletes As Integer = 0
        Dim secondCompletes As Integer = 0
        Dim runnerA As DRAVOLIOMotionTimelineRunner = Nothing
        Dim runnerB As DRAVOLIOMotionTimelineRunner = Nothing

        Try
            controlA.SetRuntimeServicesInternal(CreateProbeServices(hostA))
            controlB.SetRuntimeServicesInternal(CreateProbeServices(hostB))

            ' One plan is shared by both runners. Its 10000 ms linear duration supports the later
            ' checks that both runners are still registered after an advance.
            Dim longPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.PressDown,
                0.0F,
                1.0F,
                10000,
                DRAVOLIOMotionEasing.Linear)

            runnerA = DRAVOLIOMotionSystem.CreateTimelineRunner(
                controlA,
                "multi-window-control-a",
                longPlan,
                Sub() firstCompletes += 1,
                Sub(frame As DRAVOLIOMotionFrame) firstTicks += 1,
                Nothing,
                Nothing)
            runnerB = DRAVOLIOMotionSystem.CreateTimelineRunner(
                controlB,
                "multi-window-control-b",
                longPlan,
                Sub() secondCompletes += 1,
                Sub(frame As DRAVOLIOMotionFrame) secondTicks += 1,
                Nothing,
                Nothing)
            ' Starting a runner already delivers one frame, so each tick counter is 1 before any
            ' advance.
            runnerA.Start()
            runnerB.Start()

            If hostA.ActiveConsumerCount() <> 1 Then Return False
            If hostB.ActiveConsumerCount() <> 1 Then Return False
            If firstTicks <> 1 Then Return False
            If secondTicks <> 1 Then Return False
            ' Advancing the first clock must add frames for runner A only. A's ticks go above 1
            ' and its parameterless callback reaches at least 2, while B stays at one tick and one
            ' call.
            hostA.AdvanceScheduledAnimations()
            If firstTicks <= 1 Then Return False
            If secondTicks <> 1 Then Return False
            If firstCompletes < 2 Then Return False
            If secondCompletes <> 1 Then Return False
            If hostA.ActiveConsumerCount() <> 1 Then Return False
            If hostB.ActiveConsumerCount() <> 1 Then Return False
            Return True

        Finally
            ' Runners are disposed before the clocks and controls they use. The null-conditional
            ' calls cover a failure that happens before a runner was assigned.
            runnerA?.Dispose()
            runnerB?.Dispose()
            hostA.Dispose()
            hostB.Dispose()
            controlA.Dispose()
            controlB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The owner is a plain object with no runtime services, so the clock passed as the last
    ''' argument is its only route to a clock.
    ''' </summary>
    Private Shared Function ProbeExplicitClockRouteForNonControlOwners() As Boolean
        Dim hostA As New DRAVOLIOMotionFrameClock("multi-window-explicit-a")
        Dim hostB As New DRAVOLIOMotionFrameClock("multi-window-explicit-b")
        Dim owner As New Object()
        Dim ownerTicks As Integer = 0
        Dim runner As DRAVOLIOMotionTimelineRunner = Nothing

        Try
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
                DRAVOLIOMotionTokenId.FloatOpen,
                0.0F,
                1.0F,
                10000,
                DRAVOLIOMotionEasing.Linear)

            runner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                owner,
                "multi-window-explicit-owner",
                plan,
                Sub()
                    ' The completion callback is intentionally inert; the
                    ' explicitly routed frame callback observes host progress.
                End Sub,
                Sub(frame As DRAVOLIOMotionFrame) ownerTicks += 1,
                Nothing,
                hostA)
            runner.Start()

            ' Only the explicit owning clock may drive this runner.
            If hostA.ActiveConsumerCount() <> 1 Then Return False
            If hostB.ActiveConsumerCount() <> 0 Then Return False
            If ownerTicks <> 1 Then Return False
            ' Advancing the non-owning clock must leave the count at the single frame from Start.
            ' Only the later advance of the owning clock may raise it.
            hostB.AdvanceScheduledAnimations()
            If ownerTicks <> 1 Then Return False
            hostA.AdvanceScheduledAnimations()
            If ownerTicks <= 1 Then Return False
            Return True

        Finally
            runner?.Dispose()
            hostA.Dispose()
            hostB.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds services whose clock provider returns the given clock, while the other providers
    ''' yield Nothing or an empty size. That is enough for clock resolution without a window. The
    ''' CType on Nothing gives the first lambda a definite return type.
    ''' </summary>
    Private Shared Function CreateProbeServices(clock As DRAVOLIOMotionFrameClock) As DRAVOLIOControlRuntimeServices
        Return New DRAVOLIOControlRuntimeServices(
            Function() CType(Nothing, DRAVOLIOFloatRuntime),
            Function() SkiaSharp.SKSizeI.Empty,
            Nothing,
            Nothing,
            Function() CType(clock, DRAVOLIOMotionFrameClock))
    End Function


End Class
End Namespace
