' Checks a theme's main text-on-background colour pairs for legibility using the
' relative-luminance contrast ratio. Analyze reads the text, neutral and brand colour groups from
' the theme foundation and calls AddCheck once for each pair. AddCheck gets the ratio from
' ContrastRatio, which uses RelativeLuminance, which uses Linearized for each channel. Each
' resulting check records the theme id, the pair name, both colours as hex, the ratio, the
' threshold and whether the pair passed.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace ThemeStudio
Friend NotInheritable Class DRAVOLIOThemeStudioContrastAnalyzer
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns either zero or exactly three checks, always in the same order: primary, secondary,
    ''' on-brand.
    ''' </summary>
    Friend Shared Function Analyze(theme As IMASAppTheme) As IReadOnlyList(Of DRAVOLIOThemeStudioContrastCheck)
        Dim result As New List(Of DRAVOLIOThemeStudioContrastCheck)()
        If theme Is Nothing Then
            Return result.AsReadOnly()
        End If

        Dim foundation = DRAVOLIOAppThemeContracts.Foundation(theme)
        Dim textColors = foundation.TextColors
        Dim neutrals = foundation.Neutrals
        Dim brand = foundation.Brand
        ' If any of the three groups is missing, the result is empty instead of partial, so a
        ' theme yields all three checks or none.
        If textColors Is Nothing OrElse neutrals Is Nothing OrElse brand Is Nothing Then
            Return result.AsReadOnly()
        End If

        ' Primary and on-brand text must reach 4.5, while secondary text needs only 3.0.
        AddCheck(result, theme, "Primary text on Surface0", textColors.PrimaryText, neutrals.Surface0, 4.5R)
        AddCheck(result, theme, "Secondary text on Surface1", textColors.SecondaryText, neutrals.Surface1, 3.0R)
        AddCheck(result, theme, "On-brand text on BrandPrimary", textColors.OnBrandPrimaryText, brand.BrandPrimary, 4.5R)
        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' A pair passes when the ratio is at least the minimum, so a ratio of exactly 4.5 against 4.5
    ''' passes.
    ''' </summary>
    Private Shared Sub AddCheck(result As List(Of DRAVOLIOThemeStudioContrastCheck),
                               theme As IMASAppTheme,
                               name As String,
                               foreground As SKColor,
                               background As SKColor,
                               minimumRatio As Double)
        Dim ratio = ContrastRatio(foreground, background)
        result.Add(New DRAVOLIOThemeStudioContrastCheck(theme.Id,
                                                  name,
                                                  ToHex(foreground),
                                                  ToHex(background),
                                                  ratio,
                                                  minimumRatio,
                                                  ratio >= minimumRatio))
    End Sub

    ''' <summary>
    ''' The result does not depend on argument order, because the lighter luminance always goes on
    ''' top. It ranges from 1 for identical colours up to 21 for black on white, since (1 + 0.05) /
    ''' (0 + 0.05) = 21.
    ''' </summary>
    Private Shared Function ContrastRatio(foreground As SKColor, background As SKColor) As Double
        Dim foregroundLuminance = RelativeLuminance(foreground)
        Dim backgroundLuminance = RelativeLuminance(background)
        Dim lighter = Math.Max(foregroundLuminance, backgroundLuminance)
        Dim darker = Math.Min(foregroundLuminance, backgroundLuminance)
        Return (lighter + 0.05R) / (darker + 0.05R)
    End Function

    ''' <summary>
    ''' Alpha is ignored. The three weights sum to 1, so white gives 1.0 and black gives 0.0.
    ''' </summary>
    Private Shared Function RelativeLuminance(color As SKColor) As Double
        Dim red = Linearized(color.Red / 255.0R)
        Dim green = Linearized(color.Green / 255.0R)
        Dim blue = Linearized(color.Blue / 255.0R)
        Return 0.2126R * red + 0.7152R * green + 0.0722R * blue
    End Function

    ''' <summary>
    ''' Turns a gamma-encoded channel in the range 0 to 1 into linear light. For example, 10/255 ≈
    ''' 0.0392 is under the cutoff and gives ≈ 0.00303, while 0.5 uses the power curve and gives ≈
    ''' 0.214.
    ''' </summary>
    Private Shared Function Linearized(channel As Double) As Double
        If channel <= 0.03928R Then
            Return channel / 12.92R
        End If

        Return Math.Pow((channel + 0.055R) / 1.055R, 2.4R)
    End Function

    ''' <summary>
    ''' Formats the colour as #RRGGBBAA with alpha last, using invariant culture for stable output.
    ''' For example, opaque white becomes "#FFFFFFFF".
    ''' </summary>
    Private Shared Function ToHex(color As SKColor) As String
        Return "#" & color.Red.ToString("X2", CultureInfo.InvariantCulture) &
               color.Green.ToString("X2", CultureInfo.InvariantCulture) &
               color.Blue.ToString("X2", CultureInfo.InvariantCulture) &
               color.Alpha.ToString("X2", CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
