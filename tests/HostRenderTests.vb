Imports SkiaSharp
Imports Privarex.UI.Host
Imports Privarex.UI.Motion

Namespace Tests

    Public Class HostRenderTests

        <Fact>
        Public Sub RenderStageThatLeavesCanvasTranslatedIsRestored()
            ' The stage translates the canvas and clips it to a 3 by 3 rectangle without saving or
            ' restoring. Invoke must undo both, leaving an identity matrix and the original 20 by
            ' 20 clip.
            Using bitmap As New SKBitmap(20, 20), canvas As New SKCanvas(bitmap)
                Dim clipBefore = canvas.LocalClipBounds
                DRAVOLIOSkiaCanvasStateIsolation.Invoke("test", canvas, Sub()
                                                                            canvas.Translate(5, 7)
                                                                            canvas.ClipRect(New SKRect(0, 0, 3, 3))
                                                                        End Sub)
                Assert.Equal(SKMatrix.Identity, canvas.TotalMatrix)
                Assert.Equal(clipBefore, canvas.LocalClipBounds)
            End Using
        End Sub

        <Fact>
        Public Sub ConsumerThatRegistersAgainAsItEndsKeepsItsNewRegistration()
            Using clock As New DRAVOLIOMotionFrameClock("re-register")
                Dim owner As New Object()
                Dim nextFrames As Integer = 0
                ' The first consumer's frame callback registers "next" for the same owner and then
                ' returns False, ending itself. Ending "first" must not remove the registration
                ' that was just made.
                clock.Register(owner, "first", Sub() Return,
                               Function(deltaMs)
                                   clock.Register(owner, "next", Sub() Return,
                                                  Function(nextDeltaMs)
                                                      nextFrames += 1
                                                      Return True
                                                  End Function)
                                   Return False
                               End Function)
                ' The first advance runs "first", which re-registers and ends; the second runs
                ' "next" once, so nextFrames is exactly 1.
                clock.AdvanceScheduledAnimations()
                clock.AdvanceScheduledAnimations()
                Assert.Equal(1, nextFrames)
            End Using
        End Sub

    End Class

End Namespace
