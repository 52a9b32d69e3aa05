Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The ocean colour set: the ocean signature seed derived through the ocean profile.
    ''' </summary>
    Friend NotInheritable Class GreenOceanThemeColors

        Private Sub New()
        End Sub

        Friend Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(
                ThemeColorSeed.FromSignaturePalettes(DRAVOLIOSignatureMenuBarPalettePreset.GreenOcean),
                ThemeProfilePresets.GreenOcean())
        End Function

    End Class
End Namespace
