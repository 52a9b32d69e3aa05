Option Strict On
Option Explicit On

Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Verification

    ''' <summary>
    ''' Captures one scenario offscreen: a bitmap of the scenario's pixel size cleared to the
    ''' background, the scene built into a fresh controls layer, the layer rendered at the
    ''' scenario's DPI with its theme, then the after-layer renderers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCaptureHost

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new bitmap that the caller disposes. An invalid scenario throws; the bitmap
        ''' is disposed if building or rendering the scene throws.
        ''' </summary>
        Friend Shared Function Capture(scenario As DRAVOLIORenderVerificationScenario, background As SKColor, buildScene As Action(Of DRAVOLIORenderVerificationCaptureContext)) As SKBitmap
            If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))
            If buildScene Is Nothing Then Throw New ArgumentNullException(NameOf(buildScene))
            If Not scenario.IsValid Then Throw New ArgumentException("The render verification scenario is not valid: " & scenario.ToString(), NameOf(scenario))

            Dim dpi As Single = scenario.DpiScale
            Dim themeContext As New DRAVOLIOThemeContext(dpi, New DRAVOLIOTypography(dpi), ResolveTheme(scenario.ThemeKey), 0)
            Dim bitmap As New SKBitmap(New SKImageInfo(scenario.WidthPx, scenario.HeightPx, SKColorType.Rgba8888, SKAlphaType.Premul))
            Try
                Using canvas As New SKCanvas(bitmap)
                    canvas.Clear(background)
                    Using layer As New ControlsLayer()
                        Dim context As New DRAVOLIORenderVerificationCaptureContext(canvas, themeContext, layer, scenario)
                        buildScene(context)
                        layer.Render(canvas, themeContext)
                        context.RunAfterLayerRenderers()
                    End Using
                    canvas.Flush()
                End Using
                Return bitmap
            Catch
                bitmap.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The theme registered under the scenario's theme key; "default", a blank or an unknown
        ''' key uses the current theme.
        ''' </summary>
        Private Shared Function ResolveTheme(themeKey As String) As IMASAppTheme
            Dim key As String = If(themeKey, String.Empty).Trim()
            If key.Length > 0 AndAlso Not String.Equals(key, "default", StringComparison.OrdinalIgnoreCase) Then
                Dim theme As IMASAppTheme = ThemeManager.GetByIdCore(key)
                If theme IsNot Nothing Then
                    Return theme
                End If
            End If
            Return ThemeManager.CurrentCore
        End Function

    End Class

End Namespace
