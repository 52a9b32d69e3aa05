' Runs a self-contained check that an active motion timeline survives changes to theme scale,
' right-to-left layout, font and culture made while it runs. Passes saves the reduced-motion mode
' and both thread cultures, forces full motion and en-US, and runs the probe. It restores all
' three in Finally whatever the outcome, and turns any exception into a diagnostic report and a
' False result. The probe builds a form with a Skia GL control, a theme host, an environment
' coordinator and a frame clock, then starts one long timeline and mutates the environment. It
' passes only if the coordinator reported the change, the clock still advances the timeline and
' disposing the runner leaves no consumers.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports SkiaSharp.Views.Desktop
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Namespace Quality

    Friend NotInheritable Class DRAVOLIOThemeDpiRtlMutationDuringMotionGate

        ''' <summary>
        ''' The private constructor means the type is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Dim previousMode As Privarex.UI.Motion.DRAVOLIOMotionReducedMotionMode = Privarex.UI.Motion.DRAVOLIOMotionSystem.ReducedMotionMode
            Dim previousUiCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
            Dim previousCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            Try
                ' These fixed starting values keep the result independent of the machine's
                ' reduced-motion setting and culture.
                Privarex.UI.Motion.DRAVOLIOMotionSystem.ReducedMotionMode =
                    Privarex.UI.Motion.DRAVOLIOMotionReducedMotionMode.FullMotion
                System.Threading.Thread.CurrentThread.CurrentUICulture =
                    New System.Globalization.CultureInfo("en-US")
                System.Threading.Thread.CurrentThread.CurrentCulture =
                    New System.Globalization.CultureInfo("en-US")

                Return ProbeRuntimeEnvironmentMutationDuringActiveMotion()
            Catch ex As System.Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex, "DRAVOLIOThemeDpiRtlMutationDuringMotionGate", "Passes")
                ' An exception makes the gate fail instead of reaching the caller.
                Return False
            Finally
                ' These restores also run after every early Return, which matters because the
                ' probe switches the thread cultures to ar-SA.
                Privarex.UI.Motion.DRAVOLIOMotionSystem.ReducedMotionMode = previousMode
                System.Threading.Thread.CurrentThread.CurrentUICulture = previousUiCulture
                System.Threading.Thread.CurrentThread.CurrentCulture = previousCulture
            End Try
        End Function

        Private Shared Function ProbeRuntimeEnvironmentMutationDuringActiveMotion() As Boolean
            ' This is called before the theme host below is created and used.
            Privarex.UI.Theming.ThemeManager.EnsureInitializedCore()

            Using form As System.Windows.Forms.Form = New System.Windows.Forms.Form()
                Using glControl As SkiaSharp.Views.Desktop.SKGLControl = New SkiaSharp.Views.Desktop.SKGLControl()
                    form.Controls.Add(glControl)

                    Using themeHost As Privarex.UI.Theming.ThemeHost = New Privarex.UI.Theming.ThemeHost()
                        ' Counts the non-blank reasons passed to the coordinator's callback; after
                        ' the mutations at least one is required.
                        Dim runtimeMessageCount As Integer = 0
                        ' The baseline scale of 1.0 makes the later Ensure(1.25F) a real change.
                        themeHost.Ensure(1.0F)

                        Using coordinator =
                            New Privarex.UI.Host.DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(
                                form,
                                glControl,
                                themeHost,
                                Sub(reason)
                                    If Not String.IsNullOrWhiteSpace(reason) Then
                                        runtimeMessageCount += 1
                                    End If
                                End Sub,
                                Nothing)
                            Using frameClock = New Privarex.UI.Motion.DRAVOLIOMotionFrameClock(
                                        "theme-dpi-rtl-active-motion")
                                Dim motionOwner = New Object()
                                Dim ticks As Integer = 0
                                Dim frameCount As Integer = 0
                                Dim runner As Privarex.UI.Motion.DRAVOLIOMotionTimelineRunner = Nothing

                                Try
                                    ' The 0 to 1 transition gets a very large duration value, so
                                    ' it should not finish during the probe and the runner stays
                                    ' registered across both rounds of checks.
                                    Dim plan =
                                        Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(
                                            Privarex.UI.Motion.DRAVOLIOMotionTokenId.PanelReveal,
                                            0.0F,
                                            1.0F,
                                            600000,
                                            Privarex.UI.Motion.DRAVOLIOMotionEasing.Linear)
                                    runner =
                                        Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(
                                            motionOwner,
                                            "theme-dpi-rtl-active-motion",
                                            plan,
                                            Sub()
                                                ticks += 1
                                            End Sub,
                                            Sub(frame)
                                                frameCount += 1
                                            End Sub,
                                            Nothing,
                                            frameClock)
                                    ' Start must register exactly one consumer and deliver one
                                    ' tick and one frame right away; any other count fails at
                                    ' once.
                                    runner.Start()

                                    If frameClock.ActiveConsumerCount() <> 1 Then Return False
                                    If frameCount <> 1 Then Return False
                                    If ticks <> 1 Then Return False

                                    ' Four changes are made while motion is active: theme scale
                                    ' 1.0 to 1.25, right-to-left layout, a font one point larger
                                    ' (for example 8.25 to 9.25 points, same family and style),
                                    ' and ar-SA cultures.
                                    themeHost.Ensure(1.25F)
                                    form.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                                    Using fontValue =
                                        New System.Drawing.Font(
                                            form.Font.FontFamily,
                                            form.Font.SizeInPoints + 1.0F,
                                            form.Font.Style,
                                            System.Drawing.GraphicsUnit.Point)
                                        form.Font = fontValue
                                    End Using
                                    System.Threading.Thread.CurrentThread.CurrentUICulture =
                                        New System.Globalization.CultureInfo("ar-SA")
                                    System.Threading.Thread.CurrentThread.CurrentCulture =
                                        New System.Globalization.CultureInfo("ar-SA")
                                    ' The coordinator observes the mutated state, and its callback
                                    ' is expected to raise runtimeMessageCount.
                                    coordinator.ObserveCurrent("Motion.ThemeDpiRtlMutationDuringMotion")
                                    ' Builds a stamp of the current theme, form and control state
                                    ' to confirm that the right-to-left flag and a positive DPI
                                    ' revision were picked up.
                                    Dim committedEnvironment =
                                        Privarex.UI.Host.DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.BuildCurrentStampForTests(
                                            themeHost,
                                            form,
                                            glControl)

                                    If runtimeMessageCount <= 0 Then Return False
                                    If Not committedEnvironment.IsRightToLeft Then Return False
                                    If committedEnvironment.DpiRevision <= 0 Then Return False
                                    ' After the mutations the clock must still advance the
                                    ' timeline, pushing the frame and tick counts above their
                                    ' post-Start value of 1, and the runner must remain its only
                                    ' consumer.
                                    If Not frameClock.AdvanceScheduledAnimations() Then Return False
                                    If frameCount <= 1 Then Return False
                                    If ticks <= 1 Then Return False
                                    If frameClock.ActiveConsumerCount() <> 1 Then Return False

                                    ' The runner is cleared after disposal so Finally does not
                                    ' dispose it twice; disposal must bring the clock's consumer
                                    ' count to 0.
                                    runner.Dispose()
                                    runner = Nothing
                                    Return frameClock.ActiveConsumerCount() = 0
                                Finally
                                    ' Disposes the runner after any early Return so the frame
                                    ' clock is not left holding a consumer.
                                    If runner IsNot Nothing Then
                                        runner.Dispose()
                                    End If
                                End Try
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
