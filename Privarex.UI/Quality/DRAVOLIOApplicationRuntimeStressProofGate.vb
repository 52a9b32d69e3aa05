' Runs three application-level stress probes and passes only when all three pass; each probe turns
' any failure into False instead of throwing. The first builds a live form with an SKGLControl, a
' ThemeHost and a runtime environment coordinator. It then changes DPI scale, right-to-left
' layout, font and culture, checks the coordinator callbacks and the current stamp, and chains
' three further gates. The second probe only chains three dispose and async gates. The third seeds
' a ControlsLayer's private list through reflection and expects the next Add to be refused.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Localization
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace Quality

    Friend NotInheritable Class DRAVOLIOApplicationRuntimeStressProofGate

        Friend Const RuntimeEnvironmentChurnRecipeName As String = "APP-R01.LiveRuntimeEnvironmentChurn"
        Friend Const AsyncDisposeCallbackRecipeName As String = "APP-R02.DisposeAsyncCallbackStress"
        Friend Const DirectControlsBulkMisuseRecipeName As String = "APP-R02.100kDirectControlsMisuseRuntimeFault"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' AndAlso short-circuits, so a failing probe keeps the later ones from running.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            Return ProbeLiveRuntimeEnvironmentChurn() AndAlso
                   ProbeDisposeAndAsyncCallbackStress() AndAlso
                   Probe100kDirectControlsMisuseRuntimeFault()
        End Function

        Private Shared Function ProbeLiveRuntimeEnvironmentChurn() As Boolean
            ' Both thread cultures are captured before any change so that Finally can restore
            ' them, even when a check returns False from inside the nested Using blocks.
            Dim originalUi As CultureInfo = Thread.CurrentThread.CurrentUICulture
            Dim originalCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

            Try
                ThemeManager.EnsureInitializedCore()
                ' Pins the thread to en-US and resyncs localization first, so the later switch to
                ' ar-SY starts from a known culture.
                Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
                Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
                DRAVOLIOLocalization.UseCurrentThreadCulture("APP-R01.LiveRuntimeEnvironmentChurn.Reset")

                Using form As New Form()
                    Using control As New SKGLControl()
                        form.Controls.Add(control)

                        Using themeHost As New ThemeHost()
                            themeHost.Ensure(1.0F)
                            Dim observedReasons As New List(Of String)()
                            Dim cacheBoundaryCount As Integer = 0
                            ' The reason callback records each reported reason, storing null as
                            ' empty. The cache-boundary delegate counts its calls, runs the
                            ' supplied action synchronously and returns True. The checks below
                            ' read both counters.
                            Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(
                                        form,
                                        control,
                                        themeHost,
                                        Sub(reason As String)
                                            observedReasons.Add(If(reason, String.Empty))
                                        End Sub,
                                        Function(action As Action) As Boolean
                                            cacheBoundaryCount += 1
                                            If action IsNot Nothing Then action()
                                            Return True
                                        End Function)
                                ' Each following step changes one environment input after the
                                ' coordinator exists: scale 1.0 to 1.25, right-to-left on form and
                                ' control, a font one point larger, the ar-SY culture, and then a
                                ' manual observe.
                                themeHost.Ensure(1.25F)
                                form.RightToLeft = RightToLeft.Yes
                                control.RightToLeft = RightToLeft.Yes
                                Dim sampledFont As Font = Nothing
                                Try
                                    ' Uses the form's current family and style at SizeInPoints +
                                    ' 1, so a 9 pt font becomes 10 pt and the font always differs.
                                    sampledFont = New Font(form.Font.FontFamily, form.Font.SizeInPoints + 1.0F, form.Font.Style, GraphicsUnit.Point)
                                    form.Font = sampledFont
                                Finally
                                    If sampledFont IsNot Nothing Then sampledFont.Dispose()
                                End Try
                                DRAVOLIOLocalization.SetRuntimeCulture("ar-SY", "APP-R01.LocalizationRuntime")
                                coordinator.ObserveCurrent("APP-R01.ManualCacheBoundary")

                                Dim currentStamp As DRAVOLIORuntimeEnvironmentStamp =
                                    DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.BuildCurrentStampForTests(themeHost, form, control)
                                ' Needs at least four recorded reasons and at least one
                                ' cache-boundary call. The stamp must show right-to-left, a
                                ' non-blank culture name, and positive DPI, font, localization and
                                ' RTL revisions.
                                If observedReasons.Count < 4 Then Return False
                                If cacheBoundaryCount <= 0 Then Return False
                                If Not currentStamp.IsRightToLeft Then Return False
                                If currentStamp.DpiRevision <= 0 Then Return False
                                If currentStamp.FontRevision <= 0 Then Return False
                                If currentStamp.LocalizationRevision <= 0 Then Return False
                                If currentStamp.RtlRevision <= 0 Then Return False
                                If String.IsNullOrWhiteSpace(currentStamp.CultureName) Then Return False
                            End Using
                        End Using
                    End Using
                End Using

                ' These gates run only after the live scenario has passed and its form, control,
                ' host and coordinator have been disposed.
                Return DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Passes() AndAlso
                       DRAVOLIOLocalizationRuntimeEnvironmentCoordinatorGate.Passes() AndAlso
                       DRAVOLIODataGridRuntimeCultureIntegrationGate.Passes()
            Catch ex As Exception
                ' The exception goes to the diagnostic silencer under a probe tag and does not
                ' escape Passes.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOApplicationRuntimeStressProofGate.APP-R01",
                    "ProbeLiveRuntimeEnvironmentChurn")
                Return False
            Finally
                ' Runs on every exit path, including early Return False and caught exceptions.
                Thread.CurrentThread.CurrentUICulture = originalUi
                Thread.CurrentThread.CurrentCulture = originalCulture
                DRAVOLIOLocalization.UseCurrentThreadCulture("APP-R01.LiveRuntimeEnvironmentChurn.Restore")
            End Try
        End Function

        Private Shared Function ProbeDisposeAndAsyncCallbackStress() As Boolean
            Try
                Return DRAVOLIOFloatTransitionDisposeGate.Passes() AndAlso
                       DRAVOLIOOfficialDispatcherAsyncCompletionGate.Passes() AndAlso
                       DRAVOLIOMotionConsumerPressureGate.Passes()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOApplicationRuntimeStressProofGate.APP-R02.DisposeAsync",
                    "ProbeDisposeAndAsyncCallbackStress")
                Return False
            End Try
        End Function

        Private Shared Function Probe100kDirectControlsMisuseRuntimeFault() As Boolean
            Try
                Dim callbackCount As Integer = 0
                ' Each layer callback increments callbackCount. The probe requires zero at the
                ' end, so the refused Add must notify nobody.
                Dim controls As New ControlsLayer(Sub() callbackCount += 1)
                ' Reads the private _items list by name. If the field is missing or has another
                ' type, the probe returns False rather than throwing.
                Dim itemsField As FieldInfo =
                    GetType(ControlsLayer).GetField("_items", BindingFlags.Instance Or BindingFlags.NonPublic)
                If itemsField Is Nothing Then Return False

                Dim items As List(Of DRAVOLIOControlBase) =
                    TryCast(itemsField.GetValue(controls), List(Of DRAVOLIOControlBase))
                If items Is Nothing Then Return False

                ' Adds 99999 null entries straight into the list, bypassing Add, before the real
                ' Add attempt.
                For index As Integer = 1 To 99999
                    items.Add(Nothing)
                Next

                Dim originalCount As Integer = items.Count
                Dim blocked As Boolean = False
                Dim failureMessage As String = String.Empty

                ' Add must throw InvalidOperationException with the blocking marker in its
                ' message, matched ordinally. Any other exception type falls to the outer Catch
                ' and fails, and a normal return leaves blocked False.
                Try
                    controls.Add(New StressProbeControl("100k-direct-controls-misuse"))
                Catch runtimeEx As InvalidOperationException
                    failureMessage = runtimeEx.Message
                    blocked = failureMessage.IndexOf(
                        "DRAVOLIOControlsLayer.RetainedDirectControlsMutationBlocked",
                        StringComparison.Ordinal) >= 0
                End Try

                ' The list count must also be unchanged, so the refused Add must insert nothing.
                Return blocked AndAlso
                       Not String.IsNullOrEmpty(failureMessage) AndAlso
                       items.Count = originalCount AndAlso
                       callbackCount = 0
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOApplicationRuntimeStressProofGate.APP-R02.100k",
                    "Probe100kDirectControlsMisuseRuntimeFault")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Minimal control with an empty Render, used only as the argument to the refused Add. A
        ''' null name is stored as empty.
        ''' </summary>
        Private NotInheritable Class StressProbeControl
            Inherits DRAVOLIOControlBase

            Friend Sub New(controlName As String)
                Me.Name = If(controlName, String.Empty)
            End Sub

            Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            End Sub

        End Class

    End Class

End Namespace
