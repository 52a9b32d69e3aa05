' Chooses the source for a surface chrome theme by precedence: a panel shell theme if one is
' given, otherwise a frame surface theme, otherwise fixed built-in colors. Either argument may be
' Nothing, and a theme is returned in every case. All three branches fill the same eighteen
' constructor slots in the same order, so a new slot has to be added to each branch.
Option Strict On
Option Explicit On

Namespace Theming

Friend NotInheritable Class DRAVOLIOSignatureSurfaceChromeThemeFactory

    Private Sub New()
    End Sub

    Friend Shared Function Create(panelShell As IMASPanelShellTheme, frameSurface As IMASFrameSurfaceTheme) As IMASSurfaceChromeTheme
        ' When panelShell is present it wins, even if frameSurface is also given. Every value
        ' comes from its header, text, shadow, chrome, divider and effects groups.
        If panelShell IsNot Nothing Then
            Return New DRAVOLIOSurfaceChromeTheme(
                panelShell.Header.FillTop,
                panelShell.Header.FillMid,
                panelShell.Header.FillBottom,
                panelShell.Header.Sheen,
                panelShell.Header.Separator,
                panelShell.Text.Title,
                panelShell.Text.Subtitle,
                panelShell.Text.Icon,
                panelShell.Text.Detail,
                panelShell.Text.Accent,
                panelShell.Shadow.Base,
                panelShell.Shadow.Ambient,
                panelShell.Shadow.Contact,
                panelShell.Chrome.DefaultBorderStrength,
                panelShell.Chrome.DefaultSurfaceStrength,
                panelShell.Divider.Light,
                panelShell.Divider.Dark,
                panelShell.Effects.Glow
            )
        End If
        ' The frame surface supplies no text colors, so the four text slots before the accent get
        ' the same fixed colors as the default branch. Its ShadowBase fills all three shadow
        ' slots, TopLift serves as both sheen and glow, and SeparatorHairline serves as both
        ' separator and light divider.
        If frameSurface IsNot Nothing Then
            Return New DRAVOLIOSurfaceChromeTheme(
                frameSurface.SurfaceTop,
                frameSurface.SurfaceMid,
                frameSurface.SurfaceBot,
                frameSurface.TopLift,
                frameSurface.SeparatorHairline,
                New SkiaSharp.SKColor(28, 36, 46, 255),
                New SkiaSharp.SKColor(79, 92, 108, 255),
                New SkiaSharp.SKColor(50, 64, 82, 255),
                New SkiaSharp.SKColor(95, 108, 124, 255),
                frameSurface.BorderAccent,
                frameSurface.ShadowBase,
                frameSurface.ShadowBase,
                frameSurface.ShadowBase,
                3I,
                3I,
                frameSurface.SeparatorHairline,
                frameSurface.BottomAnchor,
                frameSurface.TopLift
            )
        End If
        ' Last resort when neither input is given. It uses fixed translucent gradient and overlay
        ' colors, the shared fixed text colors, and the core ShadowBase in every shadow slot.
        ' Border and surface strengths stay at 3, as in the frame branch.
        Return New DRAVOLIOSurfaceChromeTheme(
            New SkiaSharp.SKColor(238, 244, 249, 245),
            New SkiaSharp.SKColor(225, 234, 242, 244),
            New SkiaSharp.SKColor(211, 223, 234, 242),
            New SkiaSharp.SKColor(255, 255, 255, 70),
            New SkiaSharp.SKColor(255, 255, 255, 36),
            New SkiaSharp.SKColor(28, 36, 46, 255),
            New SkiaSharp.SKColor(79, 92, 108, 255),
            New SkiaSharp.SKColor(50, 64, 82, 255),
            New SkiaSharp.SKColor(95, 108, 124, 255),
            New SkiaSharp.SKColor(86, 155, 226, 255),
            Privarex.UI.Values.Color.Core.ShadowBase,
            Privarex.UI.Values.Color.Core.ShadowBase,
            Privarex.UI.Values.Color.Core.ShadowBase,
            3I,
            3I,
            New SkiaSharp.SKColor(255, 255, 255, 36),
            New SkiaSharp.SKColor(0, 0, 0, 28),
            New SkiaSharp.SKColor(255, 255, 255, 70)
        )
    End Function

End Class

End Namespace
