' Checks input, focus and pointer routing by building throwaway controls and participants, driving
' the focus, capture, hit-test and wheel-routing services, and reading back the state they leave
' behind. Passes chains nine probes with AndAlso, so it stops at the first one that fails. Every
' probe path ends in a Try that reports exceptions through the diagnostic silencer and turns them
' into False instead of letting them escape. Two nested doubles carry the faults:
' FocusProbeControl counts and can throw from its focus callbacks, and WheelProbeParticipant
' throws or calls back from its wheel handler. Each probe builds fresh controls and pipelines, and
' only theme initialisation is shared between them.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Quality
    Friend NotInheritable Class DRAVOLIOInputFocusRuntimeHardeningGate
        ''' <summary>
        ''' Private so the class is never instantiated; all access goes through the shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' True only if all nine probes succeed in the listed order; a later probe never runs once
        ''' an earlier one returns False.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return ProbeCaptureCancelClearsCapturedReference() AndAlso
                   ProbeFocusGotExceptionRollsBack() AndAlso
                   ProbeFocusLostExceptionKeepsPreviousFocus() AndAlso
                   ProbeSuccessfulFocusTransitionCommitsOnlyAtEnd() AndAlso
                   ProbeDpiCoordinateContract() AndAlso
                   ProbeHitTestGeometryRejectsBeforeRoutePredicate() AndAlso
                   ProbeOrdinaryWheelFaultAllowsFallbackScroll() AndAlso
                   ProbeModalWheelFaultFailsClosed() AndAlso
                   ProbeCapturedWheelFaultFailsClosed()
        End Function

        ''' <summary>
        ''' The service must clear the caller's own variable, which a ByVal parameter could not do,
        ''' so a Nothing result shows the captured reference was released.
        ''' </summary>
        Private Shared Function ProbeCaptureCancelClearsCapturedReference() As Boolean
            Try
                ' Declared as DRAVOLIOControlBase, not FocusProbeControl, so the variable's type
                ' matches the service's parameter.
                Dim control As DRAVOLIOControlBase = New FocusProbeControl("capture")
                DRAVOLIOControlsCaptureService.CancelPointerCapture(control, Nothing)
                ' Any exception from the service lands in the Catch and fails the probe, so
                ' success also means the cancel did not throw.
                Return control Is Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.CaptureCancel")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Starts with nothing focused and a target whose got-focus callback throws; the service
        ''' must absorb the fault and leave the caller's focus reference unchanged.
        ''' </summary>
        Private Shared Function ProbeFocusGotExceptionRollsBack() As Boolean
            Try
                Dim focused As DRAVOLIOControlBase = Nothing
                Dim target As New FocusProbeControl("got-throws") With {.ThrowOnGotFocus = True}

                ' The predicate accepts every control, so a refusal from it can never explain an
                ' unchanged focus.
                DRAVOLIOControlsFocusService.SetFocusedControl(focused, target, Function(ctrl) True)

                ' GotFocusCount = 1 shows the callback ran exactly once, so the rollback came from
                ' the fault and there was no retry; the counter increments before the throw, so a
                ' failing callback still counts.
                Return focused Is Nothing AndAlso
                       Not target.HasKeyboardFocus AndAlso
                       target.GotFocusCount = 1
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.FocusGotRollback")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Verifies that a throwing lost-focus callback on the current control aborts the whole
        ''' move, so the old control keeps focus and the new one is never told it got it.
        ''' </summary>
        Private Shared Function ProbeFocusLostExceptionKeepsPreviousFocus() As Boolean
            Try
                Dim oldControl As New FocusProbeControl("old")
                Dim newControl As New FocusProbeControl("next")
                Dim focused As DRAVOLIOControlBase = Nothing

                DRAVOLIOControlsFocusService.SetFocusedControl(focused, oldControl, Function(ctrl) True)
                ' Guards the setup step; without it a failure of the first transition would be
                ' misread as a rollback result.
                If Not ReferenceEquals(focused, oldControl) OrElse Not oldControl.HasKeyboardFocus Then
                    Return False
                End If

                ' Switched on only after the first transition, so the initial focus succeeds and
                ' only the hand-off faults.
                oldControl.ThrowOnLostFocus = True
                DRAVOLIOControlsFocusService.SetFocusedControl(focused, newControl, Function(ctrl) True)

                ' LostFocusCount = 1 confirms the failing callback was reached once, so the
                ' retained focus comes from rollback and not from skipping the old control.
                Return ReferenceEquals(focused, oldControl) AndAlso
                       oldControl.HasKeyboardFocus AndAlso
                       Not newControl.HasKeyboardFocus AndAlso
                       oldControl.LostFocusCount = 1
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.FocusLostRollback")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Control case for the two rollback probes: with no faults, each callback must fire
        ''' exactly once and the reference must end on the new control.
        ''' </summary>
        Private Shared Function ProbeSuccessfulFocusTransitionCommitsOnlyAtEnd() As Boolean
            Try
                Dim oldControl As New FocusProbeControl("old-success")
                Dim newControl As New FocusProbeControl("next-success")
                Dim focused As DRAVOLIOControlBase = Nothing

                DRAVOLIOControlsFocusService.SetFocusedControl(focused, oldControl, Function(ctrl) True)
                DRAVOLIOControlsFocusService.SetFocusedControl(focused, newControl, Function(ctrl) True)

                ' Old lost, new gained, and the counts at 1 together show the previous control was
                ' released and the new one committed, with no doubled callbacks.
                Return ReferenceEquals(focused, newControl) AndAlso
                       Not oldControl.HasKeyboardFocus AndAlso
                       newControl.HasKeyboardFocus AndAlso
                       oldControl.LostFocusCount = 1 AndAlso
                       newControl.GotFocusCount = 1
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.FocusCommit")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs the per-scale check at three non-unit scales; a scale of 1 would hide a missing or
        ''' doubled conversion because both sides would match.
        ''' </summary>
        Private Shared Function ProbeDpiCoordinateContract() As Boolean
            Try
                Dim dpiValues As Single() = {1.25F, 1.5F, 2.0F}
                For Each dpi In dpiValues
                    If Not ProbeDpiCoordinateContract(dpi) Then
                        Return False
                    End If
                Next

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.DpiCoordinateContract")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' No Try here; exceptions go to the calling overload's Catch. The theme context carries
        ''' the scale, which the conversion and the hit test both read.
        ''' </summary>
        Private Shared Function ProbeDpiCoordinateContract(ByVal dpi As Single) As Boolean
            ' Must run before CurrentCore is read so the context gets an initialised theme.
            ThemeManager.EnsureInitializedCore()
            Dim ctx As New DRAVOLIOThemeContext(dpi, New DRAVOLIOTypography(1.0F), ThemeManager.CurrentCore, 0)
            Dim control As New DRAVOLIOButton("dpi-contract")
            ' Bounds are logical units 10 to 50 horizontally and 20 to 60 vertically.
            control.SetLocalLayoutBoundsInternal(New SKRect(10.0F, 20.0F, 50.0F, 60.0F))

            Dim logicalPoint As New SKPoint(30.0F, 40.0F)
            ' Sits one unit left of and above the control's top-left corner, so once converted it
            ' must miss.
            Dim hostPoint As New SKPoint(9.0F, 19.0F)
            Dim surfacePoint As SKPoint = ControlsLayer.ConvertClientInputToSurfacePxForContract(ctx, logicalPoint)
            Dim hostSurfacePoint As SKPoint = ControlsLayer.ConvertClientInputToSurfacePxForContract(ctx, hostPoint)
            ' Worked case at 1.5: (30, 40) becomes (45, 60). The check fails if the conversion
            ' leaves the point unscaled or scales it twice.
            Dim expectedSurface As New SKPoint(logicalPoint.X * dpi, logicalPoint.Y * dpi)
            If Not NearlyEqual(surfacePoint.X, expectedSurface.X) OrElse Not NearlyEqual(surfacePoint.Y, expectedSurface.Y) Then
                Return False
            End If

            ' A single-element array isolates the geometry test; the predicate accepts everything,
            ' so only bounds decide the result.
            Dim controls = New DRAVOLIOControlBase() {control}
            Dim hit = DRAVOLIOControlsHitTestService.HitTestTopPointerEnabled(controls,
                                                                         ctx,
                                                                         surfacePoint,
                                                                         Function(ctrl) True)
            If Not ReferenceEquals(hit, control) Then
                Return False
            End If

            ' At 2.0 the unconverted host point (9, 19) would already be outside, but if the hit
            ' test compared surface pixels with unscaled bounds, the scaled point (18, 38) would
            ' fall inside 10–50 × 20–60; a Nothing result rules that out.
            Return DRAVOLIOControlsHitTestService.HitTestTopPointerEnabled(controls,
                                                                      ctx,
                                                                      hostSurfacePoint,
                                                                      Function(ctrl) True) Is Nothing
        End Function

        ''' <summary>
        ''' Absolute tolerance of 0.01 absorbs single-precision rounding in the scaled coordinates.
        ''' </summary>
        Private Shared Function NearlyEqual(ByVal left As Single, ByVal right As Single) As Boolean
            Return Math.Abs(left - right) <= 0.01F
        End Function

        ''' <summary>
        ''' Checks ordering inside the hit test: geometry must reject each control before the
        ''' routing predicate is consulted.
        ''' </summary>
        Private Shared Function ProbeHitTestGeometryRejectsBeforeRoutePredicate() As Boolean
            Try
                ThemeManager.EnsureInitializedCore()
                Dim ctx As New DRAVOLIOThemeContext(1.0F, New DRAVOLIOTypography(1.0F), ThemeManager.CurrentCore, 0)
                ' VB array bounds are inclusive, so this holds 10,000 controls, all at 0–10 in
                ' both axes.
                Dim controls(9999) As DRAVOLIOControlBase
                For i As Integer = 0 To controls.Length - 1
                    Dim control As New DRAVOLIOButton("hit-test-budget-" & i.ToString(CultureInfo.InvariantCulture))
                    control.SetLocalLayoutBoundsInternal(New SKRect(0.0F, 0.0F, 10.0F, 10.0F))
                    controls(i) = control
                Next

                Dim predicateCount As Integer = 0
                ' The point at (100000, 100000) lies outside every control, so no control should
                ' ever reach the predicate.
                Dim hit = DRAVOLIOControlsHitTestService.HitTestTopPointerEnabled(
                    controls,
                    ctx,
                    New SKPoint(100000.0F, 100000.0F),
                    Function(ctrl)
                        predicateCount += 1
                        Return True
                    End Function)

                ' predicateCount = 0 proves the predicate never ran, not just that nothing was
                ' hit; a count of 10,000 with a Nothing result would mean every control went
                ' through the predicate first.
                Return hit Is Nothing AndAlso predicateCount = 0
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.HitTestGeometryBudget")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A participant with no capture or modal flag throws on wheel; routing must survive that
        ''' and still reach the application-scroll fallback.
        ''' </summary>
        Private Shared Function ProbeOrdinaryWheelFaultAllowsFallbackScroll() As Boolean
            ' Declared outside the Try so the Finally can dispose the GL control even if
            ' construction or routing throws.
            Dim target As SKGLControl = Nothing
            Try
                Dim fallbackCount As Integer = 0
                target = New SKGLControl()
                ' The GL control is only a host for the pipeline; the two callbacks passed here
                ' are inert and play no part in the outcome.
                Dim pipeline As New DRAVOLIOSkiaInputRoutingPipeline(
                    target,
                    Function() False,
                    Sub()
                    End Sub)
                ' Registered at Controls priority with only its first capability flag set, so the
                ' pipeline treats it as an ordinary participant.
                pipeline.Register(New WheelProbeParticipant(
                    "ordinary-throws",
                    DRAVOLIOInputRoutingPriority.Controls,
                    New DRAVOLIOInputParticipantCapabilities(True, False, False, False, False),
                    True,
                    Nothing))
                ' Differs from the throwing participant in its priority and its last capability
                ' flag, and counts each wheel delivery through the closure.
                pipeline.Register(New WheelProbeParticipant(
                    "fallback-scroll",
                    DRAVOLIOInputRoutingPriority.ApplicationScroll,
                    New DRAVOLIOInputParticipantCapabilities(True, False, False, False, True),
                    False,
                    Sub() fallbackCount += 1))

                ' Both conditions are required: the route must report True and the fallback must
                ' run exactly once, so the fault was contained and routing went on.
                Return pipeline.RoutePointerWheel(New DRAVOLIOSkiaPointerInputArgs(4, 8, MouseButtons.None, -120, System.Drawing.Point.Empty)) AndAlso
                       fallbackCount = 1
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.OrdinaryWheelFaultFallback")
                Return False
            Finally
                If target IsNot Nothing Then
                    target.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Same fault as the ordinary probe, but the thrower carries the modal flag, the third
        ''' capability.
        ''' </summary>
        Private Shared Function ProbeModalWheelFaultFailsClosed() As Boolean
            Return ProbeBlockingWheelFaultFailsClosed(
                "modal-wheel",
                New DRAVOLIOInputParticipantCapabilities(True, False, True, False, False))
        End Function

        ''' <summary>
        ''' Same fault, but the thrower carries the capture flag, the second capability, which also
        ''' drives its HasPointerCapture.
        ''' </summary>
        Private Shared Function ProbeCapturedWheelFaultFailsClosed() As Boolean
            Return ProbeBlockingWheelFaultFailsClosed(
                "captured-wheel",
                New DRAVOLIOInputParticipantCapabilities(True, True, False, False, False))
        End Function

        ''' <summary>
        ''' Shared body for the modal and captured cases: a fault in a blocking participant must
        ''' consume the wheel event rather than let it leak to the scroll fallback.
        ''' </summary>
        Private Shared Function ProbeBlockingWheelFaultFailsClosed(ByVal name As String,
                                                                   ByVal capabilities As DRAVOLIOInputParticipantCapabilities) As Boolean
            Dim target As SKGLControl = Nothing
            Try
                Dim fallbackCount As Integer = 0
                target = New SKGLControl()
                Dim pipeline As New DRAVOLIOSkiaInputRoutingPipeline(
                    target,
                    Function() False,
                    Sub()
                    End Sub)
                ' Registered at FloatRuntime priority with the capabilities passed in, so only the
                ' blocking flag differs between the two callers.
                pipeline.Register(New WheelProbeParticipant(
                    name,
                    DRAVOLIOInputRoutingPriority.FloatRuntime,
                    capabilities,
                    True,
                    Nothing))
                ' Built exactly like the ordinary probe's fallback, so a nonzero count here can
                ' only come from the blocking participant's handling.
                pipeline.Register(New WheelProbeParticipant(
                    "blocked-fallback",
                    DRAVOLIOInputRoutingPriority.ApplicationScroll,
                    New DRAVOLIOInputParticipantCapabilities(True, False, False, False, True),
                    False,
                    Sub() fallbackCount += 1))

                ' Expects True with fallbackCount = 0: the event counts as handled even though the
                ' blocking participant threw and nothing else ran.
                Return pipeline.RoutePointerWheel(New DRAVOLIOSkiaPointerInputArgs(4, 8, MouseButtons.None, -120, System.Drawing.Point.Empty)) AndAlso
                       fallbackCount = 0
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOInputFocusRuntimeHardeningGate.BlockingWheelFaultClosed")
                Return False
            Finally
                If target IsNot Nothing Then
                    target.Dispose()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Minimal focusable control whose focus callbacks count calls and can be set to throw,
        ''' letting the focus probes inject faults at either end of a transition.
        ''' </summary>
        Private NotInheritable Class FocusProbeControl
            Inherits DRAVOLIOControlBase

            Friend Sub New(ByVal name As String)
                ' Null is stored as an empty name.
                Me.Name = If(name, String.Empty)
            End Sub

            Friend Property ThrowOnGotFocus As Boolean
            Friend Property ThrowOnLostFocus As Boolean
            Friend Property GotFocusCount As Integer
            Friend Property LostFocusCount As Integer

            ''' <summary>
            ''' Always reports that it wants keyboard focus.
            ''' </summary>
            Protected Overrides Function WantsKeyboardFocus() As Boolean
                Return True
            End Function

            Protected Overrides Sub OnGotKeyboardFocus()
                ' Counted before the throw so a probe can tell that a failing callback was
                ' actually reached.
                GotFocusCount += 1
                If ThrowOnGotFocus Then
                    Throw New InvalidOperationException("Synthetic focus-got failure.")
                End If
            End Sub

            Protected Overrides Sub OnLostKeyboardFocus()
                LostFocusCount += 1
                If ThrowOnLostFocus Then
                    Throw New InvalidOperationException("Synthetic focus-lost failure.")
                End If
            End Sub

            ''' <summary>
            ''' Empty render; these controls are never drawn.
            ''' </summary>
            Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            End Sub
        End Class

        Private NotInheritable Class WheelProbeParticipant
            Implements IMASInputParticipant

            Private ReadOnly _name As String
            Private ReadOnly _priority As DRAVOLIOInputRoutingPriority
            Private ReadOnly _capabilities As DRAVOLIOInputParticipantCapabilities
            Private ReadOnly _throwOnWheel As Boolean
            Private ReadOnly _wheelHandler As Action

            Friend Sub New(ByVal name As String,
                           ByVal priority As DRAVOLIOInputRoutingPriority,
                           ByVal capabilities As DRAVOLIOInputParticipantCapabilities,
                           ByVal throwOnWheel As Boolean,
                           ByVal wheelHandler As Action)
                _name = If(name, String.Empty)
                _priority = priority
                ' A null capabilities argument falls back to None, so the property getters never
                ' read Nothing.
                _capabilities = If(capabilities, DRAVOLIOInputParticipantCapabilities.None())
                _throwOnWheel = throwOnWheel
                _wheelHandler = wheelHandler
            End Sub

            Public ReadOnly Property Name As String Implements IMASInputParticipant.Name
                Get
                    Return _name
                End Get
            End Property

            Public ReadOnly Property Priority As DRAVOLIOInputRoutingPriority Implements IMASInputParticipant.Priority
                Get
                    Return _priority
                End Get
            End Property

            ''' <summary>
            ''' Taken from the capabilities object, so the capture flag and this property always
            ''' agree.
            ''' </summary>
            Public ReadOnly Property HasPointerCapture As Boolean Implements IMASInputParticipant.HasPointerCapture
                Get
                    Return _capabilities.HasCapture
                End Get
            End Property

            Public ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities Implements IMASInputParticipant.Capabilities
                Get
                    Return _capabilities
                End Get
            End Property

            ''' <summary>
            ''' Always declines pointer hit interest, so it takes part in routing only by priority
            ''' and capabilities.
            ''' </summary>
            Public Function WantsPointer(ByVal xPx As Integer, ByVal yPx As Integer) As Boolean Implements IMASInputParticipant.WantsPointer
                Return False
            End Function

            Public Sub ReleasePointerCapture() Implements IMASInputParticipant.ReleasePointerCapture
            End Sub

            Public Sub ClearPointerHover() Implements IMASInputParticipant.ClearPointerHover
            End Sub

            Public Sub HostLostFocus() Implements IMASInputParticipant.HostLostFocus
            End Sub

            ''' <summary>
            ''' This and the other non-wheel handlers pass input on untouched.
            ''' </summary>
            Public Function PointerMove(ByVal args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerMove
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function PointerDown(ByVal args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerDown
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function PointerUp(ByVal args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerUp
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function PointerWheel(ByVal args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerWheel
                ' Checked before the handler, so a throwing participant never reaches its callback
                ' or counts a delivery.
                If _throwOnWheel Then
                    Throw New InvalidOperationException("Synthetic wheel route failure.")
                End If

                If _wheelHandler IsNot Nothing Then
                    _wheelHandler()
                End If

                ' Reports the wheel as handled after the callback runs; the flags passed are the
                ' same for every participant.
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, False, False)
            End Function

            Public Function PointerLeave() As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.PointerLeave
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function KeyDown(ByVal e As KeyEventArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.KeyDown
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function KeyUp(ByVal e As KeyEventArgs) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.KeyUp
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function TextInput(ByVal e As KeyPressEventArgs, ByVal text As String) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.TextInput
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function

            Public Function Win32ImeMessage(ByVal m As Message) As DRAVOLIOInputRoutingResult Implements IMASInputParticipant.Win32ImeMessage
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End Function
        End Class
    End Class
End Namespace
