' Acts as a pass/fail gate that checks the Skia host surface clear color follows the background of
' one fixed theme instead of white. Passes chains three probes with AndAlso, so it stops at the
' first failure and later probes never run. The first probe resolves the color through the clear
' policy twice, once from the theme and once from a ThemeHost context. The second checks the
' policy's fallback color. The third applies the theme globally, builds a real surface control,
' and restores the previously active theme afterwards. ExpectedBaseBackground supplies the
' reference color for the first and third probes, and each probe logs any exception and reports
' False.
Imports SkiaSharp
Imports Privarex.UI.Host
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics

Namespace Quality

''' <summary>
''' Internal gate that proves host surface clear color follows the active DRAVOLIO theme background.
''' </summary>
Friend NotInheritable Class DRAVOLIOHostSurfaceThemeAwareClearGate

    ''' <summary>
    ''' Every probe that needs a theme looks up this id; if no theme has it, those probes return
    ''' False instead of throwing.
    ''' </summary>
    Private Const DarkThemeId As String = "dark-blue-night-sky-dravolio-signature"

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return ProbeClearPolicyUsesThemeBackground() AndAlso
               ProbeFallbackIsNeutralNotWhite() AndAlso
               ProbeSurfaceControlBackColorFollowsPolicy()
    End Function

    Private Shared Function ProbeClearPolicyUsesThemeBackground() As Boolean
        Try
            ' Runs before the lookup so GetByIdCore is not queried against an uninitialized
            ' ThemeManager.
            ThemeManager.EnsureInitializedCore()

            Dim theme As IMASAppTheme = ThemeManager.GetByIdCore(DarkThemeId)
            If theme Is Nothing Then
                Return False
            End If

            ' Throws InvalidOperationException when the theme has no default background palette;
            ' the Catch below turns that into False.
            Dim expectedBackground As SKColor = ExpectedBaseBackground(theme)
            Dim resolved As SKColor = DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveForThemeOrFallback(theme)

            If Not resolved.Equals(expectedBackground) Then
                Return False
            End If

            ' White is rejected separately, so a theme whose base background is itself white still
            ' fails the gate even though the first comparison matched.
            If resolved.Equals(SKColors.White) Then
                Return False
            End If

            ' This is the second route: the policy must return the same color when it resolves
            ' from a host context built for the theme. Using disposes the host on every exit,
            ' including the early Return.
            Using themeHost As New ThemeHost()
                themeHost.EnsureWithResolvedTheme(1F, theme)

                If Not DRAVOLIOSkiaHostSurfaceClearPolicy.ResolveForContextOrFallback(themeHost.Context).Equals(expectedBackground) Then
                    Return False
                End If
            End Using

            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOHostSurfaceThemeAwareClearGate.Policy",
                                                       "ProbeClearPolicyUsesThemeBackground")
            Return False
        End Try
    End Function

    Private Shared Function ProbeFallbackIsNeutralNotWhite() As Boolean
        Try
            ' Passes only for a fully opaque color that is not white. For example, an alpha-255
            ' dark gray passes, while a half-transparent gray or opaque white fails.
            Dim fallback As SKColor = DRAVOLIOSkiaHostSurfaceClearPolicy.FallbackClearColor
            Return fallback.Alpha = 255 AndAlso
                   Not fallback.Equals(SKColors.White)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOHostSurfaceThemeAwareClearGate.Fallback",
                                                       "ProbeFallbackIsNeutralNotWhite")
            Return False
        End Try
    End Function

    Private Shared Function ProbeSurfaceControlBackColorFollowsPolicy() As Boolean
        Dim previousThemeId As String = Nothing

        Try
            ThemeManager.EnsureInitializedCore()
            ' Captured before switching themes so Finally can reapply it. It stays Nothing if
            ' anything before this assignment throws, and then no restore is attempted.
            previousThemeId = ThemeManager.CurrentCore.Id

            If Not ThemeManager.TryApplyThemeCore(DarkThemeId) Then
                Return False
            End If

            Dim theme As IMASAppTheme = ThemeManager.GetByIdCore(DarkThemeId)
            If theme Is Nothing Then
                Return False
            End If

            Dim expectedBackground As SKColor = ExpectedBaseBackground(theme)
            Dim expectedDrawingColor As System.Drawing.Color = DRAVOLIOSkiaHostSurfaceClearPolicy.ToDrawingColor(expectedBackground)

            ' The control is constructed after the theme switch, so its initial clear color and
            ' BackColor must already reflect the applied theme.
            Using surface As New DRAVOLIOSkiaHostSurfaceControl()
                If Not surface.TransientClearColor.Equals(expectedBackground) Then
                    Return False
                End If

                ' Compares ToArgb values because System.Drawing.Color.Equals also compares color
                ' names, so a named and an unnamed color with the same channels would not be
                ' equal. Casting to Control reads the property as declared on Control.
                If DirectCast(surface, System.Windows.Forms.Control).BackColor.ToArgb() <> expectedDrawingColor.ToArgb() Then
                    Return False
                End If

                ' Feeds a translucent color with alpha 80. The next two checks require the control
                ' to keep red 12, green 34 and blue 56 with alpha forced to 255.
                surface.SetTransientClearColor(New SKColor(12, 34, 56, 80))

                If surface.TransientClearColor.Alpha <> 255 Then
                    Return False
                End If

                If DirectCast(surface, System.Windows.Forms.Control).BackColor.ToArgb() <> System.Drawing.Color.FromArgb(255, 12, 34, 56).ToArgb() Then
                    Return False
                End If
            End Using

            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOHostSurfaceThemeAwareClearGate.SurfaceControl",
                                                       "ProbeSurfaceControlBackColorFollowsPolicy")
            Return False
        Finally
            ' Runs on every exit path, including the early Returns. Restore failures are logged
            ' and swallowed so they cannot change the probe's result.
            If Not String.IsNullOrWhiteSpace(previousThemeId) Then
                Try
                    ThemeManager.TryApplyThemeCore(previousThemeId)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                               "DRAVOLIOHostSurfaceThemeAwareClearGate.RestoreTheme",
                                                               "ProbeSurfaceControlBackColorFollowsPolicy")
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads BaseBg from the foundation's default background palette and passes it through
    ''' DRAVOLIOSkiaHostSurfaceClearPolicy.NormalizeOpaque before it is compared with what the
    ''' policy returns.
    ''' </summary>
    Private Shared Function ExpectedBaseBackground(theme As IMASAppTheme) As SKColor
        Dim foundation As IMASThemeFoundation = DRAVOLIOAppThemeContracts.Foundation(theme)

        If foundation Is Nothing OrElse foundation.Background Is Nothing OrElse
           foundation.Background.[Default] Is Nothing Then
            Throw New InvalidOperationException("Theme does not provide a background default palette.")
        End If

        Return DRAVOLIOSkiaHostSurfaceClearPolicy.NormalizeOpaque(foundation.Background.[Default].BaseBg)
    End Function

End Class

End Namespace
