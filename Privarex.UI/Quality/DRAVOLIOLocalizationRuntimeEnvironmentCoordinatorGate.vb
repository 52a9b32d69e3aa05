' Checks how a runtime culture change reaches a Skia host through its environment coordinator,
' without touching the thread's own cultures. Passes runs three probes in order with AndAlso, so a
' failing probe skips those after it. Each probe saves the thread UI and formatting cultures, sets
' known values, and restores them in Finally. It then re-syncs localization to the thread culture,
' so one probe's runtime culture does not leak into the next. Two probes build a throwaway form, a
' GL host control and a ThemeHost, and attach a coordinator whose refresh and post delegates are
' closures over local counters.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports SkiaSharp.Views.Desktop

Namespace Quality

    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every probe must pass for the gate to pass. AndAlso stops at the first False.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return ProbeLocalizationRuntimeMutationRequestsRefresh() AndAlso
                   ProbeRuntimeCultureDoesNotMutateThreadCulture() AndAlso
                   ProbeLocalizationRuntimePostFailureDoesNotInlineObserve()
        End Function

        ''' <summary>
        ''' Switches the runtime culture from en-US to ar-SY while a coordinator is attached. It
        ''' requires a refresh whose reason names the localization runtime, and environment stamps
        ''' that differ in culture, direction and revisions.
        ''' </summary>
        Private Shared Function ProbeLocalizationRuntimeMutationRequestsRefresh() As Boolean
            Dim previousUiCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
            Dim previousCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
            Try
                ThemeManager.EnsureInitializedCore()
                Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo("en-US")
                Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
                ' Aligns localization with the en-US thread culture so the probe starts from a
                ' known state whatever earlier code left behind.
                DRAVOLIOLocalization.UseCurrentThreadCulture("LocalizationRuntimeEnvironmentGate.ResetStart")

                Using form As New Form(),
                      hostControl As New SKGLControl()
                    form.Controls.Add(hostControl)
                    Using themeHost As New ThemeHost()
                        Dim refreshCount As Integer = 0
                        Dim privarexLocalizationRefreshRequested As Boolean = False
                        ' The theme host is set to a 1.0 scale so DPI cannot account for any
                        ' difference between the two stamps.
                        themeHost.Ensure(1.0F)

                        Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(
                            form,
                            hostControl,
                            themeHost,
                            Sub(ByVal reason As String)
                                refreshCount += 1
                                If reason IsNot Nothing AndAlso
                                   reason.IndexOf("LocalizationRuntime", StringComparison.OrdinalIgnoreCase) >= 0 Then
                                    privarexLocalizationRefreshRequested = True
                                End If
                            End Sub,
                            Nothing)
                            Dim englishSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot =
                                DRAVOLIOLocalization.SetRuntimeCulture("en-US", "LocalizationRuntimeEnvironment.Gate.en-US")
                            ' Each stamp is built right after its culture change, so it captures
                            ' the environment at that moment.
                            Dim englishStamp As RuntimeEnvironment.DRAVOLIORuntimeEnvironmentStamp =
                                DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.BuildCurrentStampForTests(
                                    themeHost,
                                    form,
                                    hostControl)

                            Dim arabicSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot =
                                DRAVOLIOLocalization.SetRuntimeCulture("ar-SY", "LocalizationRuntimeEnvironment.Gate.ar-SY")
                            Dim arabicStamp As RuntimeEnvironment.DRAVOLIORuntimeEnvironmentStamp =
                                DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.BuildCurrentStampForTests(
                                    themeHost,
                                    form,
                                    hostControl)

                            ' CultureName is expected as two culture names joined by a pipe. The
                            ' Arabic stamp must be right-to-left, and both the localization and
                            ' RTL revisions must change between the stamps. The Usings dispose the
                            ' coordinator, theme host and form before Finally restores the thread
                            ' cultures.
                            Return englishSnapshot IsNot Nothing AndAlso
                                   arabicSnapshot IsNot Nothing AndAlso
                                   refreshCount > 0 AndAlso
                                   privarexLocalizationRefreshRequested AndAlso
                                   String.Equals(englishStamp.CultureName, "en-US|en-US", StringComparison.OrdinalIgnoreCase) AndAlso
                                   String.Equals(arabicStamp.CultureName, "ar-SY|ar-SY", StringComparison.OrdinalIgnoreCase) AndAlso
                                   arabicStamp.IsRightToLeft AndAlso
                                   Not englishStamp.SameAs(arabicStamp) AndAlso
                                   arabicStamp.LocalizationRevision <> englishStamp.LocalizationRevision AndAlso
                                   arabicStamp.RtlRevision <> englishStamp.RtlRevision
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' An exception is recorded as a diagnostic and counts as a failure. The thread
                ' cultures are still restored by Finally.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.Refresh", NameOf(ProbeLocalizationRuntimeMutationRequestsRefresh), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.vb", 86)
                Return False
            Finally
                Thread.CurrentThread.CurrentUICulture = previousUiCulture
                Thread.CurrentThread.CurrentCulture = previousCulture
                ' Puts localization back on the restored thread culture, undoing the runtime
                ' culture set during the probe.
                DRAVOLIOLocalization.UseCurrentThreadCulture("LocalizationRuntimeEnvironmentGate.RestoreThreadCulture")
            End Try
        End Function

        ''' <summary>
        ''' Sets the thread to de-DE, a left-to-right culture, then selects ar-SY as the runtime
        ''' culture. It passes only if both thread cultures stay de-DE while localization reports
        ''' right-to-left, which shows the runtime culture is tracked apart from the thread.
        ''' </summary>
        Private Shared Function ProbeRuntimeCultureDoesNotMutateThreadCulture() As Boolean
            Dim previousUiCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
            Dim previousCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
            Try
                Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo("de-DE")
                Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("de-DE")
                DRAVOLIOLocalization.UseCurrentThreadCulture("LocalizationRuntimeEnvironmentGate.NoThreadMutation.Reset")

                DRAVOLIOLocalization.SetRuntimeCulture("ar-SY", "LocalizationRuntimeEnvironmentGate.NoThreadMutation.Arabic")
                Return String.Equals(Thread.CurrentThread.CurrentUICulture.Name, "de-DE", StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(Thread.CurrentThread.CurrentCulture.Name, "de-DE", StringComparison.OrdinalIgnoreCase) AndAlso
                       DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.NoThreadMutation", NameOf(ProbeRuntimeCultureDoesNotMutateThreadCulture), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.vb", 110)
                Return False
            Finally
                Thread.CurrentThread.CurrentUICulture = previousUiCulture
                Thread.CurrentThread.CurrentCulture = previousCulture
                DRAVOLIOLocalization.UseCurrentThreadCulture("LocalizationRuntimeEnvironmentGate.NoThreadMutation.Restore")
            End Try
        End Function

        ''' <summary>
        ''' Supplies a post delegate that counts each request and returns False. After a culture
        ''' change it requires at least one post attempt and zero refresh calls, so a rejected post
        ''' must not lead to the refresh running inline.
        ''' </summary>
        Private Shared Function ProbeLocalizationRuntimePostFailureDoesNotInlineObserve() As Boolean
            Dim previousUiCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
            Dim previousCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
            Try
                Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo("en-US")
                Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
                ' Setting en-US before the coordinator exists makes the later ar-SY call a real
                ' change, and any notification for this reset happens before the counters are
                ' attached.
                DRAVOLIOLocalization.SetRuntimeCulture("en-US", "LocalizationRuntimeEnvironmentGate.PostRejected.Reset")

                Using form As New Form(),
                      hostControl As New SKGLControl()
                    form.Controls.Add(hostControl)
                    Using themeHost As New ThemeHost()
                        Dim refreshCount As Integer = 0
                        Dim postCount As Integer = 0
                        themeHost.Ensure(1.0F)

                        Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(
                            form,
                            hostControl,
                            themeHost,
                            Sub(ByVal reason As String)
                                refreshCount += 1
                            End Sub,
                            Function(ByVal action As Action) As Boolean
                                postCount += 1
                                ' Returning False reports every posted action as not accepted, and
                                ' the action itself is never invoked.
                                Return False
                            End Function)
                            DRAVOLIOLocalization.SetRuntimeCulture("ar-SY", "LocalizationRuntimeEnvironmentGate.PostRejected.Arabic")
                            Return postCount > 0 AndAlso
                                   refreshCount = 0
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.PostRejected", NameOf(ProbeLocalizationRuntimePostFailureDoesNotInlineObserve), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.vb", 158)
                Return False
            Finally
                Thread.CurrentThread.CurrentUICulture = previousUiCulture
                Thread.CurrentThread.CurrentCulture = previousCulture
                DRAVOLIOLocalization.UseCurrentThreadCulture("LocalizationRuntimeEnvironmentGate.PostRejected.Restore")
            End Try
        End Function

    End Class

End Namespace
