' Self-check that DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator asks for a refresh when the host
' environment changes. Each of the four probes builds a Form with an SKGLControl child and a
' ThemeHost ensured at 1F. It then creates the coordinator with a callback that counts refresh
' requests and changes one thing: the theme-host value, right-to-left, the font or the thread
' culture. The count is read on the very next line, so the request must be made synchronously.
' Passes stops at the first failing probe.
Option Strict On
Option Explicit On

Imports Privarex.UI.Host
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports SkiaSharp.Views.Desktop
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Namespace Quality
Friend NotInheritable Class DRAVOLIORuntimeEnvironmentMutationCoordinatorGate

	Private Sub New()
	End Sub

	Friend Shared Function Passes() As Boolean

		Return ProbeDpiSnapshotMutationRequestsRefresh() AndAlso
				ProbeRightToLeftEventRequestsRefresh() AndAlso
				ProbeFontEventRequestsRefresh() AndAlso
				ProbeCultureObservationRequestsRefresh()

	End Function

	Private Shared Function ProbeDpiSnapshotMutationRequestsRefresh() As Boolean

		Try
			ThemeManager.EnsureInitializedCore()
			Using host As New Form()
				Using view As New SKGLControl()
					host.Controls.Add(view)

					Using themeHost As New ThemeHost()
						' Ensured before the coordinator exists, so 1F is its baseline and the
						' later 1.25F is a change.
						themeHost.Ensure(1F)
						Dim refreshCount As Integer = 0
						Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(host, view, themeHost,
								Sub(reason)
									' Only reasons containing RuntimeEnvironment, in any letter
									' case, are counted, so refreshes for other reasons cannot
									' make this probe pass; the other probes count every reason.
									If reason IsNot Nothing AndAlso reason.IndexOf("RuntimeEnvironment", StringComparison.OrdinalIgnoreCase) >= 0 Then
										refreshCount += 1
									End If
								End Sub, Nothing)
							themeHost.Ensure(1.25F)
							Return refreshCount > 0
						End Using
					End Using
				End Using
			End Using
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Dpi",
				"ProbeDpiSnapshotMutationRequestsRefresh")
			Return False
		End Try

	End Function

	Private Shared Function ProbeRightToLeftEventRequestsRefresh() As Boolean

		Try
			ThemeManager.EnsureInitializedCore()
			Using host As New Form()
				Using view As New SKGLControl()
					host.Controls.Add(view)

					Using themeHost As New ThemeHost()
						themeHost.Ensure(1F)
						Dim refreshCount As Integer = 0
						Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(host, view, themeHost,
								Sub(reason)
									refreshCount += 1
								End Sub, Nothing)
							' A Form reports RightToLeft.No by default, so setting Yes is a real
							' change that raises RightToLeftChanged.
							host.RightToLeft = RightToLeft.Yes
							Return refreshCount > 0
						End Using
					End Using
				End Using
			End Using
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Rtl",
				"ProbeRightToLeftEventRequestsRefresh")
			Return False
		End Try

	End Function

	Private Shared Function ProbeFontEventRequestsRefresh() As Boolean

		Try
			ThemeManager.EnsureInitializedCore()
			Using host As New Form()
				Using view As New SKGLControl()
					host.Controls.Add(view)

					Using themeHost As New ThemeHost()
						themeHost.Ensure(1F)
						Dim refreshCount As Integer = 0
						Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(host, view, themeHost,
								Sub(reason)
									refreshCount += 1
								End Sub, Nothing)
							Dim replacement As Drawing.Font = Nothing
							Try
								' One point larger with the same family and style, so the assigned
								' font always differs and the form's font-change event fires.
								replacement = New Drawing.Font(host.Font.FontFamily, host.Font.SizeInPoints + 1F, host.Font.Style, Drawing.GraphicsUnit.Point)
								host.Font = replacement
							Finally
								If replacement IsNot Nothing Then replacement.Dispose()
							End Try
							Return refreshCount > 0
						End Using
					End Using
				End Using
			End Using
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Font",
				"ProbeFontEventRequestsRefresh")
			Return False
		End Try

	End Function

	Private Shared Function ProbeCultureObservationRequestsRefresh() As Boolean

		' Captured before the Try so that Finally can restore the thread even if setup fails.
		Dim originalUiCulture As CultureInfo = Thread.CurrentThread.CurrentUICulture
		Dim originalCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
		Try
			ThemeManager.EnsureInitializedCore()
			Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
			Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
			' The en-US baseline is applied and pushed into localization before the coordinator is
			' built, so its starting snapshot is left-to-right.
			DRAVOLIOLocalization.UseCurrentThreadCulture("RuntimeEnvironmentMutationCoordinatorGate.Culture.ResetStart")

			Using host As New Form()
				Using view As New SKGLControl()
					host.Controls.Add(view)

					Using themeHost As New ThemeHost()
						themeHost.Ensure(1F)
						Dim refreshCount As Integer = 0
						Using coordinator As New DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator(host, view, themeHost,
								Sub(reason)
									refreshCount += 1
								End Sub, Nothing)
							Thread.CurrentThread.CurrentUICulture = New CultureInfo("ar-SY")
							Thread.CurrentThread.CurrentCulture = New CultureInfo("ar-SY")
							' Setting the thread culture raises no event the coordinator could
							' hear, so the probe calls ObserveCurrent explicitly; the rebuilt
							' stamp must then report right-to-left for the ar-SY culture.
							coordinator.ObserveCurrent("RuntimeEnvironment.CultureMutation")
							Dim stamp = DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.BuildCurrentStampForTests(themeHost, host, view)
							Return refreshCount > 0 AndAlso stamp.IsRightToLeft
						End Using
					End Using
				End Using
			End Using
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Culture",
				"ProbeCultureObservationRequestsRefresh")
			Return False
		Finally
			Thread.CurrentThread.CurrentUICulture = originalUiCulture
			Thread.CurrentThread.CurrentCulture = originalCulture
			' Localization is re-synced with the restored cultures so that later code does not
			' keep the test culture.
			DRAVOLIOLocalization.UseCurrentThreadCulture("RuntimeEnvironmentMutationCoordinatorGate.Culture.Restore")
		End Try

	End Function

End Class
End Namespace
