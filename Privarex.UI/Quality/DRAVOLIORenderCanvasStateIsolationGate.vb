' Self-check that a render stage run through DRAVOLIOSkiaCanvasStateIsolation cannot leave
' translate or clip changes on the canvas for later drawing, whether the stage returns normally or
' throws, and that each case is recorded as a RenderFallback fault. Both probes run with the
' silencer's two throw switches turned off, and the switches are restored afterwards. Each probe
' clears the fault channel, runs the stage, then paints a black square at 80..90 and samples its
' centre.
Option Strict On
Option Explicit On

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports SkiaSharp

Namespace Quality
Friend NotInheritable Class DRAVOLIORenderCanvasStateIsolationGate

Private Sub New()
End Sub

Friend Shared Function Passes() As Boolean

	' The second probe runs only if the first one passed.
	Dim ok As Boolean = RunWithoutStrictSwallowThrows(AddressOf ProbeMaliciousClipTranslateDoesNotLeakToFollowingDraw)
	ok = ok AndAlso RunWithoutStrictSwallowThrows(AddressOf ProbeThrowingStageRestoresCanvasStateBeforeRethrow)

	Return ok

End Function

Private Shared Function RunWithoutStrictSwallowThrows(probe As Func(Of Boolean)) As Boolean

	Dim savedSwallow As Boolean = DRAVOLIOExceptionSilencer.ThrowOnSwallowedException
	Dim savedLifecycle As Boolean = DRAVOLIOExceptionSilencer.ThrowOnLifecycleBreakingException
	Dim savedTrace As Boolean = DRAVOLIOExceptionSilencer.TraceRepeatedBoundaryExceptions
	Try
		' Keeps the trace setting but disables both throw switches for the probe; Finally restores
		' all three even when the probe throws.
		DRAVOLIOExceptionSilencer.ConfigureStrictness(False, False, savedTrace)
		Return probe IsNot Nothing AndAlso probe.Invoke()
	Finally
		DRAVOLIOExceptionSilencer.ConfigureStrictness(savedSwallow, savedLifecycle, savedTrace)
	End Try

End Function

Private Shared Function ProbeMaliciousClipTranslateDoesNotLeakToFollowingDraw() As Boolean

	Try
		' Cleared first so that a fault left by an earlier run cannot satisfy FaultRecordedFor.
		DRAVOLIORuntimeFaultChannel.ResetForTests()

		Using surface As New SKBitmap(96, 96, False)
			Using canvas As New SKCanvas(surface)
				canvas.Clear(SKColors.White)

				DRAVOLIOSkiaCanvasStateIsolation.Invoke("DRAVOLIORenderCanvasStateIsolationGate.MaliciousStage", canvas,
					Sub()
						' Leaves a 64 translate and an 8x8 clip (device 64..72) on the canvas; if
						' these leaked, the black rect at 80..90 would land at 144..154, off the
						' 96x96 bitmap and outside the clip, so (85,85) would stay white.
						canvas.Translate(64F, 64F)
						canvas.ClipRect(New SKRect(0F, 0F, 8F, 8F), SKClipOperation.Intersect, False)
						Using poison As New SKPaint With {
							.IsAntialias = False,
							.Color = SKColors.Red
						}
							canvas.DrawRect(New SKRect(0F, 0F, 96F, 96F), poison)
						End Using
					End Sub
				)

				Using probe As New SKPaint With {
					.IsAntialias = False,
					.Color = SKColors.Black
				}
					canvas.DrawRect(New SKRect(80F, 80F, 90F, 90F), probe)
				End Using

				Return surface.GetPixel(85, 85).Equals(SKColors.Black) AndAlso
					FaultRecordedFor("DRAVOLIORenderCanvasStateIsolationGate.MaliciousStage")
			End Using
		End Using
	Catch ex As Exception
		DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
			"DRAVOLIORenderCanvasStateIsolationGate.MaliciousClipTranslate",
			"ProbeMaliciousClipTranslateDoesNotLeakToFollowingDraw")
		Return False
	End Try

End Function

Private Shared Function ProbeThrowingStageRestoresCanvasStateBeforeRethrow() As Boolean

	Try
		DRAVOLIORuntimeFaultChannel.ResetForTests()

		Using surface As New SKBitmap(96, 96, False)
			Using canvas As New SKCanvas(surface)
				canvas.Clear(SKColors.White)

				Dim threw As Boolean = False
				' Only InvalidOperationException is caught here, so the stage's exception must
				' come back unwrapped; any other type reaches the outer Catch and fails the probe.
				Try
					DRAVOLIOSkiaCanvasStateIsolation.Invoke("DRAVOLIORenderCanvasStateIsolationGate.ThrowingStage", canvas,
						Sub()
							canvas.Translate(64F, 64F)
							canvas.ClipRect(New SKRect(0F, 0F, 8F, 8F), SKClipOperation.Intersect, False)
							Throw New InvalidOperationException("Synthetic render-stage failure for canvas-state isolation proof.")
						End Sub
					)
				Catch ex As InvalidOperationException
					threw = True
				End Try

				Using probe As New SKPaint With {
					.IsAntialias = False,
					.Color = SKColors.Black
				}
					' Drawn after the rethrow, so black at (85,85) shows the state was restored
					' before the exception left Invoke.
					canvas.DrawRect(New SKRect(80F, 80F, 90F, 90F), probe)
				End Using

				Return threw AndAlso
					surface.GetPixel(85, 85).Equals(SKColors.Black) AndAlso
					FaultRecordedFor("DRAVOLIORenderCanvasStateIsolationGate.ThrowingStage")
			End Using
		End Using
	Catch ex As Exception
		DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
			"DRAVOLIORenderCanvasStateIsolationGate.ThrowingStageRestore",
			"ProbeThrowingStageRestoresCanvasStateBeforeRethrow")
		Return False
	End Try

End Function

Private Shared Function FaultRecordedFor(contextFragment As String) As Boolean

	' A fault matches only if it is RenderFallback and its context contains both the isolation
	' prefix and the given stage name, compared ordinally.
	For Each fault In DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()
		If fault Is Nothing Then Continue For
		If fault.Category <> DRAVOLIOExceptionHandlingCategory.RenderFallback Then Continue For
		If fault.Context.IndexOf("Render.CanvasStateIsolation.", StringComparison.Ordinal) < 0 Then Continue For
		If fault.Context.IndexOf(contextFragment, StringComparison.Ordinal) < 0 Then Continue For
		Return True
	Next

	Return False

End Function

End Class
End Namespace
