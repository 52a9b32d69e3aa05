Imports SkiaSharp

Namespace TextInput

    ''' <summary>
    ''' Pixel snapping for sharp text: positions snap to whole pixels and sizes to half pixels.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextCrispRendering

        Private Sub New()
        End Sub

        Friend Shared Function SnapTextX(x As Single) As Single
            If Single.IsNaN(x) OrElse Single.IsInfinity(x) Then Return x
            Return CSng(Math.Round(x, MidpointRounding.AwayFromZero))
        End Function

        Friend Shared Function SnapBaseline(y As Single) As Single
            If Single.IsNaN(y) OrElse Single.IsInfinity(y) Then Return y
            Return CSng(Math.Round(y, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>
        ''' Rounds to the nearest half pixel, never below 1 px; a non-finite size is left as is.
        ''' </summary>
        Friend Shared Function SnapTextSize(size As Single) As Single
            If Single.IsNaN(size) OrElse Single.IsInfinity(size) Then Return size
            Return Math.Max(1.0F, CSng(Math.Round(size * 2.0F, MidpointRounding.AwayFromZero) / 2.0F))
        End Function

        ''' <summary>
        ''' Antialiased, subpixel-positioned, hinted text.
        ''' </summary>
        Friend Shared Sub ConfigurePaint(paint As SKPaint)
            If paint Is Nothing Then Return
            paint.IsAntialias = True
            paint.SubpixelText = True
            paint.HintingLevel = SKPaintHinting.Normal
        End Sub

    End Class

End Namespace
