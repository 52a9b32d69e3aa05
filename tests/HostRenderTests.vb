Imports SkiaSharp
Imports Privarex.UI.Host

Namespace Tests

    Public Class HostRenderTests

        <Fact>
        Public Sub RenderStageThatLeavesCanvasTranslatedIsRestored()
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

    End Class

End Namespace
