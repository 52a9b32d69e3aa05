Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The night sky colour set: the night sky signature seed derived through the night sky profile.
    ''' </summary>
    Friend NotInheritable Class DarkBlueNightSkyThemeColors

        Private Sub New()
        End Sub

        Friend Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(
                ThemeColorSeed.FromSignaturePalettes(DRAVOLIOSignatureMenuBarPalettePreset.DarkBlueNightSky),
                ThemeProfilePresets.DarkBlueNightSky())
        End Function

    End Class
End Namespace
