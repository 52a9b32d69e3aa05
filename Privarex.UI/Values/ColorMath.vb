Imports SkiaSharp

Namespace Values

    ''' <summary>
    ''' Colour arithmetic shared by themes and renderers: sRGB, linear-light, OKLab/OKLCH and HSV
    ''' blends, alpha helpers and readable-text selection. Weights are clamped to 0..1 (NaN and
    ''' infinities count as 0); hues are in degrees.
    ''' </summary>
    Friend NotInheritable Class ColorMath

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A colour in OKLCH: lightness 0..1, chroma (0 and up) and hue in degrees.
        ''' </summary>
        Friend Structure OklchColor
            Friend L As Single
            Friend C As Single
            Friend H As Single

            Friend Sub New(l As Single, c As Single, h As Single)
                Me.L = l
                Me.C = c
                Me.H = h
            End Sub
        End Structure

        ''' <summary>
        ''' A colour in HSV: hue in degrees 0..360, saturation and value 0..1.
        ''' </summary>
        Friend Structure HsvColor
            Friend H As Single
            Friend S As Single
            Friend V As Single
        End Structure

        Private Structure OklabColor
            Friend L As Double
            Friend A As Double
            Friend B As Double
        End Structure

#Region "Scalars"

        ''' <summary>Clamps to 0..1; NaN and infinities give 0.</summary>
        Friend Shared Function ClampUnit(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>Wraps a hue into 0 (inclusive) to 360 (exclusive); NaN and infinities give 0.</summary>
        Friend Shared Function NormalizeHueDegrees(degrees As Single) As Single
            If Single.IsNaN(degrees) OrElse Single.IsInfinity(degrees) Then Return 0.0F
            Dim wrapped = degrees Mod 360.0F
            If wrapped < 0.0F Then wrapped += 360.0F
            If wrapped >= 360.0F Then wrapped = 0.0F
            Return wrapped
        End Function

        Private Shared Function ToByte(value As Double) As Byte
            If Double.IsNaN(value) Then Return 0
            Return CByte(Math.Max(0.0R, Math.Min(255.0R, Math.Round(value))))
        End Function

        Private Shared Function Lerp(a As Double, b As Double, t As Double) As Double
            Return a + (b - a) * t
        End Function

#End Region

#Region "Alpha"

        ''' <summary>Returns the colour with the given alpha (0..255, rounded and clamped).</summary>
        Friend Shared Function WithAlpha(color As SKColor, alpha As Single) As SKColor
            Return New SKColor(color.Red, color.Green, color.Blue, ToByte(alpha))
        End Function

        ''' <summary>Multiplies the alpha by a factor (rounded and clamped to 0..255).</summary>
        Friend Shared Function ScaleAlpha(color As SKColor, factor As Single) As SKColor
            If Single.IsNaN(factor) OrElse factor <= 0.0F Then Return WithAlpha(color, 0.0F)
            Return WithAlpha(color, color.Alpha * factor)
        End Function

#End Region

#Region "sRGB blends"

        ''' <summary>Straight blend of the sRGB channels and alpha: t = 0 gives a, t = 1 gives b.</summary>
        Friend Shared Function Mix(a As SKColor, b As SKColor, t As Single) As SKColor
            Dim w As Double = ClampUnit(t)
            Return New SKColor(
                ToByte(Lerp(a.Red, b.Red, w)),
                ToByte(Lerp(a.Green, b.Green, w)),
                ToByte(Lerp(a.Blue, b.Blue, w)),
                ToByte(Lerp(a.Alpha, b.Alpha, w)))
        End Function

        ''' <summary>Blends in linear light (sRGB decoded, blended, encoded again); alpha blends straight.</summary>
        Friend Shared Function MixLinear(a As SKColor, b As SKColor, t As Single) As SKColor
            Dim w As Double = ClampUnit(t)
            Return New SKColor(
                EncodeChannel(Lerp(DecodeChannel(a.Red), DecodeChannel(b.Red), w)),
                EncodeChannel(Lerp(DecodeChannel(a.Green), DecodeChannel(b.Green), w)),
                EncodeChannel(Lerp(DecodeChannel(a.Blue), DecodeChannel(b.Blue), w)),
                ToByte(Lerp(a.Alpha, b.Alpha, w)))
        End Function

        ''' <summary>Moves the colour toward black by amount; alpha is kept.</summary>
        Friend Shared Function TowardBlack(color As SKColor, amount As Single) As SKColor
            Dim keep As Double = 1.0R - ClampUnit(amount)
            Return New SKColor(ToByte(color.Red * keep), ToByte(color.Green * keep), ToByte(color.Blue * keep), color.Alpha)
        End Function

        ''' <summary>
        ''' Moves the colour toward the grey of the same luma (Rec. 709 weights) by amount; alpha is kept.
        ''' </summary>
        Friend Shared Function Desaturate(color As SKColor, amount As Single) As SKColor
            Dim w As Double = ClampUnit(amount)
            Dim grey = 0.2126R * color.Red + 0.7152R * color.Green + 0.0722R * color.Blue
            Return New SKColor(
                ToByte(Lerp(color.Red, grey, w)),
                ToByte(Lerp(color.Green, grey, w)),
                ToByte(Lerp(color.Blue, grey, w)),
                color.Alpha)
        End Function

#End Region

#Region "Perceptual blends"

        ''' <summary>Blends in OKLab; alpha blends straight.</summary>
        Friend Shared Function MixPerceptual(a As SKColor, b As SKColor, t As Single) As SKColor
            Dim w As Double = ClampUnit(t)
            Dim la = ToOklab(a)
            Dim lb = ToOklab(b)
            Dim mixed As New OklabColor With {
                .L = Lerp(la.L, lb.L, w),
                .A = Lerp(la.A, lb.A, w),
                .B = Lerp(la.B, lb.B, w)}
            Return FromOklab(mixed, ToByte(Lerp(a.Alpha, b.Alpha, w)))
        End Function

        ''' <summary>
        ''' Blends in OKLCH, turning the hue the short way round; alpha blends straight. When one
        ''' side is nearly grey its hue is undefined, so the other side's hue is used.
        ''' </summary>
        Friend Shared Function MixPerceptualLch(a As SKColor, b As SKColor, t As Single) As SKColor
            Dim w As Single = ClampUnit(t)
            Return FromOklch(LerpOklch(ToOklch(a), ToOklch(b), w), ToByte(Lerp(a.Alpha, b.Alpha, w)))
        End Function

        ''' <summary>Moves the colour toward target in OKLCH by amount; the colour's own alpha is kept.</summary>
        Friend Shared Function TowardPerceptualLch(color As SKColor, target As SKColor, amount As Single) As SKColor
            Return FromOklch(LerpOklch(ToOklch(color), ToOklch(target), ClampUnit(amount)), color.Alpha)
        End Function

        ''' <summary>Multiplies the OKLCH chroma by factor (negative counts as 0); alpha is kept.</summary>
        Friend Shared Function ScaleChromaPerceptual(color As SKColor, factor As Single) As SKColor
            Dim lch = ToOklch(color)
            lch.C = Math.Max(0.0F, lch.C * Math.Max(0.0F, factor))
            Return FromOklch(lch, color.Alpha)
        End Function

        Private Shared Function LerpOklch(a As OklchColor, b As OklchColor, t As Single) As OklchColor
            Const GreyChroma As Single = 0.0001F
            Dim ha = a.H
            Dim hb = b.H
            If a.C < GreyChroma Then ha = hb
            If b.C < GreyChroma Then hb = ha

            Dim delta = hb - ha
            If delta > 180.0F Then delta -= 360.0F
            If delta < -180.0F Then delta += 360.0F

            Return New OklchColor(
                a.L + (b.L - a.L) * t,
                a.C + (b.C - a.C) * t,
                NormalizeHueDegrees(ha + delta * t))
        End Function

#End Region

#Region "OKLCH conversion"

        ''' <summary>Converts an sRGB colour (alpha ignored) to OKLCH.</summary>
        Friend Shared Function ToOklch(color As SKColor) As OklchColor
            Dim lab = ToOklab(color)
            Dim c = Math.Sqrt(lab.A * lab.A + lab.B * lab.B)
            Dim h = Math.Atan2(lab.B, lab.A) * 180.0R / Math.PI
            Return New OklchColor(CSng(lab.L), CSng(c), NormalizeHueDegrees(CSng(h)))
        End Function

        ''' <summary>Converts OKLCH back to sRGB with the given alpha; out-of-gamut channels are clamped.</summary>
        Friend Shared Function FromOklch(lch As OklchColor, alpha As Byte) As SKColor
            Dim hr = lch.H * Math.PI / 180.0R
            Dim c = Math.Max(0.0R, lch.C)
            Dim lab As New OklabColor With {
                .L = Math.Max(0.0R, Math.Min(1.0R, lch.L)),
                .A = c * Math.Cos(hr),
                .B = c * Math.Sin(hr)}
            Return FromOklab(lab, alpha)
        End Function

        Private Shared Function ToOklab(color As SKColor) As OklabColor
            Dim r = DecodeChannel(color.Red)
            Dim g = DecodeChannel(color.Green)
            Dim b = DecodeChannel(color.Blue)

            Dim l = Math.Pow(0.4122214708R * r + 0.5363325363R * g + 0.0514459929R * b, 1.0R / 3.0R)
            Dim m = Math.Pow(0.2119034982R * r + 0.6806995451R * g + 0.1073969566R * b, 1.0R / 3.0R)
            Dim s = Math.Pow(0.0883024619R * r + 0.2817188376R * g + 0.6299787005R * b, 1.0R / 3.0R)

            Return New OklabColor With {
                .L = 0.2104542553R * l + 0.793617785R * m - 0.0040720468R * s,
                .A = 1.9779984951R * l - 2.428592205R * m + 0.4505937099R * s,
                .B = 0.0259040371R * l + 0.7827717662R * m - 0.808675766R * s}
        End Function

        Private Shared Function FromOklab(lab As OklabColor, alpha As Byte) As SKColor
            Dim l = lab.L + 0.3963377774R * lab.A + 0.2158037573R * lab.B
            Dim m = lab.L - 0.1055613458R * lab.A - 0.0638541728R * lab.B
            Dim s = lab.L - 0.0894841775R * lab.A - 1.291485548R * lab.B
            l = l * l * l
            m = m * m * m
            s = s * s * s

            Dim r = 4.0767416621R * l - 3.3077115913R * m + 0.2309699292R * s
            Dim g = -1.2684380046R * l + 2.6097574011R * m - 0.3413193965R * s
            Dim b = -0.0041960863R * l - 0.7034186147R * m + 1.707614701R * s

            Return New SKColor(EncodeChannel(r), EncodeChannel(g), EncodeChannel(b), alpha)
        End Function

        Private Shared Function DecodeChannel(value As Byte) As Double
            Dim c = value / 255.0R
            If c <= 0.04045R Then Return c / 12.92R
            Return Math.Pow((c + 0.055R) / 1.055R, 2.4R)
        End Function

        Private Shared Function EncodeChannel(linear As Double) As Byte
            If Double.IsNaN(linear) OrElse linear <= 0.0R Then Return 0
            If linear >= 1.0R Then Return 255
            Dim c = If(linear <= 0.0031308R, linear * 12.92R, 1.055R * Math.Pow(linear, 1.0R / 2.4R) - 0.055R)
            Return ToByte(c * 255.0R)
        End Function

#End Region

#Region "HSV"

        ''' <summary>Builds a colour from hue (degrees, wrapped), saturation and value (clamped to 0..1).</summary>
        Friend Shared Function FromHsv(hue As Single, saturation As Single, value As Single, alpha As Byte) As SKColor
            Dim h As Double = NormalizeHueDegrees(hue) / 60.0R
            Dim s As Double = ClampUnit(saturation)
            Dim v As Double = ClampUnit(value)

            Dim sector = CInt(Math.Floor(h)) Mod 6
            Dim f = h - Math.Floor(h)
            Dim p = v * (1.0R - s)
            Dim q = v * (1.0R - s * f)
            Dim t = v * (1.0R - s * (1.0R - f))

            Dim r, g, b As Double
            Select Case sector
                Case 0 : r = v : g = t : b = p
                Case 1 : r = q : g = v : b = p
                Case 2 : r = p : g = v : b = t
                Case 3 : r = p : g = q : b = v
                Case 4 : r = t : g = p : b = v
                Case Else : r = v : g = p : b = q
            End Select

            Return New SKColor(ToByte(r * 255.0R), ToByte(g * 255.0R), ToByte(b * 255.0R), alpha)
        End Function

        ''' <summary>Splits a colour (alpha ignored) into hue in degrees, saturation and value.</summary>
        Friend Shared Function ToHsv(color As SKColor) As HsvColor
            Dim r = color.Red / 255.0R
            Dim g = color.Green / 255.0R
            Dim b = color.Blue / 255.0R
            Dim max = Math.Max(r, Math.Max(g, b))
            Dim min = Math.Min(r, Math.Min(g, b))
            Dim delta = max - min

            Dim h As Double = 0.0R
            If delta > 0.0R Then
                If max = r Then
                    h = 60.0R * (((g - b) / delta) Mod 6.0R)
                ElseIf max = g Then
                    h = 60.0R * (((b - r) / delta) + 2.0R)
                Else
                    h = 60.0R * (((r - g) / delta) + 4.0R)
                End If
            End If

            Return New HsvColor With {
                .H = NormalizeHueDegrees(CSng(h)),
                .S = If(max > 0.0R, CSng(delta / max), 0.0F),
                .V = CSng(max)}
        End Function

#End Region

#Region "Readability"

        ''' <summary>
        ''' Returns whichever of the two text colours has the higher WCAG contrast ratio against the
        ''' background (the first on a tie).
        ''' </summary>
        Friend Shared Function ChooseReadableText(background As SKColor, darkText As SKColor, lightText As SKColor) As SKColor
            Dim bg = RelativeLuminance(background)
            Return If(ContrastRatio(bg, RelativeLuminance(darkText)) >= ContrastRatio(bg, RelativeLuminance(lightText)), darkText, lightText)
        End Function

        Private Shared Function RelativeLuminance(color As SKColor) As Double
            Return 0.2126R * DecodeChannel(color.Red) + 0.7152R * DecodeChannel(color.Green) + 0.0722R * DecodeChannel(color.Blue)
        End Function

        Private Shared Function ContrastRatio(a As Double, b As Double) As Double
            Return (Math.Max(a, b) + 0.05R) / (Math.Min(a, b) + 0.05R)
        End Function

#End Region

    End Class

End Namespace
