' Converts between SkiaSharp RGB colours and hue/saturation/lightness triples so that shadow
' colours can be adjusted in HSL space. Hue is in degrees from 0 to 360, and saturation and
' lightness are fractions from 0 to 1. Callers get a triple from RgbToHsl, rescale its parts, and
' pass them back through HslToRgb. HslToRgb wraps and clamps those rescaled values before
' converting.
Imports SkiaSharp

Namespace Rendering
Partial Friend NotInheritable Class DRAVOLIOShadowPainter

    ''' <summary>
    ''' Holds only shared members; the private constructor prevents instances.
    ''' </summary>
    Private NotInheritable Class HslMath
        Private Sub New()
        End Sub

        Friend Shared Function Clamp01(v As Single) As Single
            If v < 0F Then
                Return 0F
            End If
            If v > 1F Then
                Return 1F
            End If
            Return v
        End Function

        ''' <summary>
        ''' Brings any finite hue into [0, 360) by whole turns. For example, -30 becomes 330 and 725
        ''' becomes 5.
        ''' </summary>
        Friend Shared Function WrapHue(h As Single) As Single
            While h < 0F
                h += 360F
            End While
            While h >= 360F
                h -= 360F
            End While
            Return h
        End Function

        ''' <summary>
        ''' Returns a signed hue step whose magnitude is at most 180 degrees. For example, going
        ''' from 350 to 10 gives 20 rather than -340.
        ''' </summary>
        Friend Shared Function HueShortestDelta(fromHue As Single, toHue As Single) As Single
            Dim d As Single = toHue - fromHue
            If d > 180F Then
                d -= 360F
            End If
            If d < -180F Then
                d += 360F
            End If
            Return d
        End Function

        Friend Shared Sub RgbToHsl(c As SKColor, ByRef h As Single, ByRef s As Single, ByRef l As Single)
            Dim r As Single = c.Red / 255F
            Dim g As Single = c.Green / 255F
            Dim b As Single = c.Blue / 255F
            Dim mx As Single = Math.Max(r, Math.Max(g, b))
            Dim mn As Single = Math.Min(r, Math.Min(g, b))
            Dim d As Single = mx - mn
            l = (mx + mn) * 0.5F
            ' Grey, where max equals min, has no defined hue, so hue and saturation are both
            ' reported as 0.
            If d <= 0.00001F Then
                h = 0F
                s = 0F
                Return
            End If
            Dim denom As Single = 1F - Math.Abs(2F * l - 1F)
            s = d / Math.Max(0.00001F, denom)
            If mx = r Then
                ' Single Mod keeps the dividend's sign. For example, (255,0,128) yields about -30
                ' degrees here, and the wrap below turns it into about 330.
                h = ((g - b) / d) Mod 6F
            ElseIf mx = g Then
                h = ((b - r) / d) + 2F
            Else
                h = ((r - g) / d) + 4F
            End If
            h = h * 60F
            If h < 0F Then
                h += 360F
            End If
        End Sub

        Friend Shared Function HslToRgb(h As Single, s As Single, l As Single, a As Byte) As SKColor
            h = WrapHue(h)
            s = Clamp01(s)
            l = Clamp01(l)
            ' Uses the chroma / second-component / match decomposition. For example, h 0, s 1, l
            ' 0.5 gives chroma 1, x 0 and m 0, which is pure red.
            Dim cChroma As Single = (1F - Math.Abs(2F * l - 1F)) * s
            Dim x As Single = cChroma * (1F - Math.Abs(((h / 60F) Mod 2F) - 1F))
            Dim m As Single = l - cChroma * 0.5F
            Dim r1 As Single, g1 As Single, b1 As Single
            Select Case True
                Case h < 60F
                    r1 = cChroma : g1 = x : b1 = 0F
                Case h < 120F
                    r1 = x : g1 = cChroma : b1 = 0F
                Case h < 180F
                    r1 = 0F : g1 = cChroma : b1 = x
                Case h < 240F
                    r1 = 0F : g1 = x : b1 = cChroma
                Case h < 300F
                    r1 = x : g1 = 0F : b1 = cChroma
                Case Else
                    r1 = cChroma : g1 = 0F : b1 = x
            End Select
            ' CInt rounds to the nearest integer; Clamp255 catches float error that pushes a
            ' channel just past the byte range.
            Dim ri As Integer = Clamp255(CInt((r1 + m) * 255F))
            Dim gi As Integer = Clamp255(CInt((g1 + m) * 255F))
            Dim bi As Integer = Clamp255(CInt((b1 + m) * 255F))
            Return New SKColor(CByte(ri), CByte(gi), CByte(bi), a)
        End Function

        Private Shared Function Clamp255(v As Integer) As Integer
            If v < 0 Then
                Return 0
            End If
            If v > 255 Then
                Return 255
            End If
            Return v
        End Function
    End Class
End Class
End Namespace
