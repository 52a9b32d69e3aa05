Option Strict On
Option Explicit On

Imports System.IO
Imports SkiaSharp

Namespace Verification

    ''' <summary>
    ''' Writes the difference PNG of a failed comparison: the current capture faded to 30 % with
    ''' every differing pixel painted red. Any other result clears a stale difference file.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderDifferenceImageWriter

        Private Shared ReadOnly DifferenceColor As New SKColor(230, 30, 45)

        Private Sub New()
        End Sub

        ''' <summary>A failed comparison with differing pixels needs a difference image.</summary>
        Friend Shared Function RequiresDifferenceArtifact(diff As DRAVOLIORenderDiffResult) As Boolean
            Return diff IsNot Nothing AndAlso
                diff.Scenario IsNot Nothing AndAlso
                diff.Outcome = DRAVOLIORenderVerificationOutcome.Failed AndAlso
                diff.DifferentPixelCount > 0
        End Function

        ''' <summary>
        ''' Writes or clears the scenario's difference PNG. Without a same-size baseline and capture
        ''' on disk the stale file is cleared and nothing is written.
        ''' </summary>
        Friend Shared Sub WriteDifference(store As DRAVOLIORenderBaselineStore, diff As DRAVOLIORenderDiffResult)
            If store Is Nothing OrElse diff Is Nothing OrElse diff.Scenario Is Nothing Then Return
            Dim differencePath As String = store.GetDifferencePath(diff.Scenario)
            If File.Exists(differencePath) Then File.Delete(differencePath)
            If Not RequiresDifferenceArtifact(diff) Then Return

            Using baseline As SKBitmap = store.LoadBaseline(diff.Scenario),
                  current As SKBitmap = DRAVOLIORenderBaselineStore.LoadPng(store.GetCurrentPath(diff.Scenario))
                If baseline Is Nothing OrElse current Is Nothing OrElse baseline.Width <> current.Width OrElse baseline.Height <> current.Height Then
                    Return
                End If

                Using output As New SKBitmap(New SKImageInfo(current.Width, current.Height, SKColorType.Rgba8888, SKAlphaType.Premul))
                    Using canvas As New SKCanvas(output), fade As New SKPaint() With {.Color = New SKColor(255, 255, 255, 77)}
                        canvas.Clear(SKColors.White)
                        canvas.DrawBitmap(current, 0.0F, 0.0F, fade)
                    End Using
                    Dim width As Integer = current.Width
                    Dim tolerance As Integer = diff.Settings.ChannelTolerance
                    DRAVOLIORenderImageComparer.ForEachPixelDelta(baseline, current, Sub(index As Integer, delta As Integer)
                                                                                         If delta > tolerance Then output.SetPixel(index Mod width, index \ width, DifferenceColor)
                                                                                     End Sub)
                    Directory.CreateDirectory(store.DifferenceDirectory)
                    Using image As SKImage = SKImage.FromBitmap(output), data As SKData = image.Encode(SKEncodedImageFormat.Png, 100)
                        File.WriteAllBytes(differencePath, data.ToArray())
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
