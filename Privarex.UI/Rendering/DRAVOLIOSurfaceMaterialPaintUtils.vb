Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Small paint helpers shared by the surface materials.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialPaintUtils

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Mixes the colour channels of <paramref name="a"/> toward <paramref name="b"/> by t (0..1)
        ''' and gives the result the stated alpha.
        ''' </summary>
        Friend Shared Function Mix(a As SKColor, b As SKColor, t As Single, alpha As Byte) As SKColor
            Dim k As Single = Math.Max(0.0F, Math.Min(1.0F, t))
            Return New SKColor(Lerp(a.Red, b.Red, k), Lerp(a.Green, b.Green, k), Lerp(a.Blue, b.Blue, k), alpha)
        End Function

        ''' <summary>A round rect with the radius clamped to half the shorter side.</summary>
        Friend Shared Function RoundRect(rect As SKRect, radius As Single) As SKRoundRect
            Dim r As Single = Math.Max(0.0F, Math.Min(radius, Math.Min(rect.Width, rect.Height) / 2.0F))
            If Single.IsNaN(r) Then r = 0.0F
            Return New SKRoundRect(rect, r, r)
        End Function

        ''' <summary>
        ''' Maps a strength level 1..6 linearly onto minValue..maxValue; levels outside are clamped.
        ''' </summary>
        Friend Shared Function LevelFactor(level As Integer, minValue As Single, maxValue As Single) As Single
            Dim clamped As Integer = Math.Max(1, Math.Min(6, level))
            Return minValue + ((clamped - 1) / 5.0F) * (maxValue - minValue)
        End Function

        ''' <summary>The colour with its alpha multiplied by factor (0..1).</summary>
        Friend Shared Function ScaleAlpha(c As SKColor, factor As Single) As SKColor
            Dim k As Single = Math.Max(0.0F, Math.Min(1.0F, factor))
            Return c.WithAlpha(CByte(Math.Round(c.Alpha * k)))
        End Function

        Private Shared Function Lerp(a As Byte, b As Byte, t As Single) As Byte
            Return CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(a + ((CInt(b) - CInt(a)) * t))))))
        End Function

    End Class

End Namespace
