Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The office colour set: the office signature seed derived through the office profile.
    ''' </summary>
    Friend NotInheritable Class PremiumOfficeThemeColors

        Private Sub New()
        End Sub

        Friend Shared Function Create() As ThemeColors
            Return ThemeColorsFactory.Build(
                ThemeColorSeed.FromSignaturePalettes(DRAVOLIOSignatureMenuBarPalettePreset.PremiumOffice),
                ThemeProfilePresets.PremiumOffice())
        End Function

    End Class
End Namespace
