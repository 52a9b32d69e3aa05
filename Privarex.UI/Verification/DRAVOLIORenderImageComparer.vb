Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Verification

    ''' <summary>
    ''' Compares a capture with its baseline pixel by pixel in RGBA. A pixel differs when any
    ''' channel moves by more than the settings' tolerance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderImageComparer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A missing image is Invalid; a size mismatch fails with every pixel counted as
        ''' different; otherwise the share of differing pixels decides Passed or Failed.
        ''' </summary>
        Friend Shared Function Compare(scenario As DRAVOLIORenderVerificationScenario, baseline As SKBitmap, current As SKBitmap, settings As DRAVOLIORenderDiffSettings) As DRAVOLIORenderDiffResult
            Dim effective As DRAVOLIORenderDiffSettings = If(settings, DRAVOLIORenderDiffSettings.Strict)
            If baseline Is Nothing OrElse current Is Nothing Then
                Return New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Invalid, 0, 0, 0, effective, If(baseline Is Nothing, "Approved baseline could not be decoded.", "Current capture is missing."))
            End If

            Dim pixelCount As Integer = current.Width * current.Height
            If baseline.Width <> current.Width OrElse baseline.Height <> current.Height Then
                Return New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Failed, pixelCount, pixelCount, 255, effective,
                    "Baseline size " & baseline.Width & "x" & baseline.Height & " differs from capture size " & current.Width & "x" & current.Height & ".")
            End If

            Dim differentPixels As Integer = 0
            Dim maxDelta As Integer = 0
            ForEachPixelDelta(baseline, current, Sub(index As Integer, delta As Integer)
                                                     If delta > maxDelta Then maxDelta = delta
                                                     If delta > effective.ChannelTolerance Then differentPixels += 1
                                                 End Sub)

            Dim ratio As Double = If(pixelCount = 0, 0.0R, differentPixels / pixelCount)
            If differentPixels = 0 OrElse ratio <= effective.MaxDifferentPixelRatio Then
                Return New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Passed, pixelCount, differentPixels, maxDelta, effective, "Screenshot matches approved baseline.")
            End If
            Return New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Failed, pixelCount, differentPixels, maxDelta, effective,
                differentPixels & " pixel(s) differ from the approved baseline (max channel delta " & maxDelta & ").")
        End Function

        ''' <summary>
        ''' Calls visit with each pixel index (row-major) and its largest channel delta. Both
        ''' bitmaps must have the same size.
        ''' </summary>
        Friend Shared Sub ForEachPixelDelta(first As SKBitmap, second As SKBitmap, visit As Action(Of Integer, Integer))
            Using a As SKBitmap = ToRgba(first), b As SKBitmap = ToRgba(second)
                Dim bytesA As Byte() = a.Bytes
                Dim bytesB As Byte() = b.Bytes
                Dim width As Integer = a.Width
                For y As Integer = 0 To a.Height - 1
                    Dim rowA As Integer = y * a.RowBytes
                    Dim rowB As Integer = y * b.RowBytes
                    For x As Integer = 0 To width - 1
                        Dim offsetA As Integer = rowA + x * 4
                        Dim offsetB As Integer = rowB + x * 4
                        Dim delta As Integer = 0
                        For channel As Integer = 0 To 3
                            delta = Math.Max(delta, Math.Abs(CInt(bytesA(offsetA + channel)) - CInt(bytesB(offsetB + channel))))
                        Next
                        visit(y * width + x, delta)
                    Next
                Next
            End Using
        End Sub

        ''' <summary>A copy in RGBA 8888 premultiplied, so both images compare in one layout.</summary>
        Private Shared Function ToRgba(bitmap As SKBitmap) As SKBitmap
            Dim copy As SKBitmap = bitmap.Copy(SKColorType.Rgba8888)
            If copy Is Nothing Then Throw New InvalidOperationException("The bitmap could not be converted to RGBA.")
            Return copy
        End Function

    End Class

End Namespace
