' Works out the single opaque color used to clear the host surface and to paint the WinForms
' control behind it. The lookup tries the context theme, then the theme manager's current theme,
' then a fixed neutral color. Each step logs its own failure as diagnostic-only and falls through
' to the next. The result is forced opaque, turned into a System.Drawing color and assigned to the
' control and its parent.
Imports SkiaSharp
Imports MainInternal = Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Host
''' <summary>
''' Resolves the host surface background from the active DRAVOLIO theme.
''' </summary>
Friend NotInheritable Class DRAVOLIOSkiaHostSurfaceClearPolicy
    ''' <summary>
    ''' Fixed RGBA color used whenever no theme background can be read; it is already fully opaque.
    ''' </summary>
    Private Shared ReadOnly NeutralFallback As SKColor = New SKColor(246,
                                                                     249,
                                                                     253,
                                                                     255)

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property FallbackClearColor As SKColor
        Get
            Return NeutralFallback
        End Get
    End Property

    ''' <summary>
    ''' A null context, or one whose Theme getter throws, falls back to the current global theme
    ''' rather than straight to the neutral color.
    ''' </summary>
    Friend Shared Function ResolveForContextOrFallback(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx Is Nothing Then Return ResolveCurrentThemeOrFallback()
        Try
            Return ResolveForThemeOrFallback(ctx.Theme)
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "HostSurface.ClearPolicy.Context",
                "ResolveForContextOrFallback")
            Return ResolveCurrentThemeOrFallback()
        End Try
    End Function

    Friend Shared Function ResolveCurrentThemeOrFallback() As SKColor
        Try
            ' Initialization is requested before CurrentCore is read; if either call throws, the
            ' neutral color is returned.
            ThemeManager.EnsureInitializedCore()
            Return ResolveForThemeOrFallback(ThemeManager.CurrentCore)
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "HostSurface.ClearPolicy.CurrentTheme",
                "ResolveCurrentThemeOrFallback")
            Return NeutralFallback
        End Try
    End Function

    ''' <summary>
    ''' Follows theme, foundation, background and default palette in turn. Any missing link returns
    ''' the neutral color; otherwise the palette's BaseBg is returned made opaque.
    ''' </summary>
    Friend Shared Function ResolveForThemeOrFallback(theme As IMASAppTheme) As SKColor
        If theme Is Nothing Then Return NeutralFallback
        Try
            Dim f As IMASThemeFoundation = DRAVOLIOAppThemeContracts.Foundation(theme)
            If f Is Nothing OrElse f.Background Is Nothing Then Return NeutralFallback
            Dim bg As IMASBackgroundPaletteTheme = f.Background.Default
            If bg Is Nothing Then Return NeutralFallback
            Return NormalizeOpaque(bg.BaseBg)
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "HostSurface.ClearPolicy.Theme",
                "ResolveForThemeOrFallback")
            Return NeutralFallback
        End Try
    End Function

    ''' <summary>
    ''' Only alpha changes: (10, 20, 30, 128) becomes (10, 20, 30, 255), and opaque colors are
    ''' returned as they are.
    ''' </summary>
    Friend Shared Function NormalizeOpaque(color As SKColor) As SKColor
        Return If(color.Alpha = &HFF,
                  color,
                  color.WithAlpha(CByte(255)))
    End Function

    ''' <summary>
    ''' The result always has alpha 255, which matters because WinForms controls reject a non-opaque
    ''' BackColor unless they opt in to transparent backgrounds.
    ''' </summary>
    Friend Shared Function ToDrawingColor(color As SKColor) As Color
        Dim opaque As SKColor = NormalizeOpaque(color)
        Return System.Drawing.Color.FromArgb(opaque.Alpha, opaque.Red, opaque.Green, opaque.Blue)
    End Function

    ''' <summary>
    ''' Maps 0 to 255 onto 0 to 1, so 128 becomes about 0.502.
    ''' </summary>
    Friend Shared Function ToFloatChannel(channel As Byte) As Single
        Return CSng(channel) / 255.0F
    End Function

    ''' <summary>
    ''' Disposed or missing controls are skipped. The control and its parent are set in separate Try
    ''' blocks, so a failure on one does not stop the other.
    ''' </summary>
    Friend Shared Sub ApplyToControlAndOwner(control As Control, color As SKColor)
        If control Is Nothing OrElse control.IsDisposed Then Return
        Dim winColor As Color = ToDrawingColor(color)
        Try
            control.BackColor = winColor
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "HostSurface.ClearPolicy.ControlBackColor",
                MainInternal.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "ApplyToControlAndOwner")
        End Try
        ' The parent gets the same color even if setting the control's color failed.
        Dim owner As Control = control.Parent
        If owner Is Nothing OrElse owner.IsDisposed Then Return
        Try
            owner.BackColor = winColor
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "HostSurface.ClearPolicy.OwnerBackColor",
                MainInternal.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                "ApplyToControlAndOwner")
        End Try
    End Sub
End Class

End Namespace
