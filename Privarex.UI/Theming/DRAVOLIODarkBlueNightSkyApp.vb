Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Built-in "Dark Blue Night Sky" theme: the Dark Blue Night Sky foundation with the signature families and the matching
    ''' menu bar palette.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODarkBlueNightSkyApp
        Inherits DRAVOLIOAppThemeBase

        Friend Const ThemeId As String = "dark-blue-night-sky-dravolio-signature"

        Friend Sub New()
            Me.New(ThemeAssembly.Build(
                New DarkBlueNightSkyFoundationFactory(),
                New DRAVOLIOSignatureThemeFamiliesFactory(DRAVOLIOSignatureMenuBarPalettePreset.DarkBlueNightSky)))
        End Sub

        Private Sub New(parts As ThemeAssembly)
            MyBase.New(ThemeId, "Dark Blue Night Sky", 1, parts.Foundation, parts.Families)
        End Sub

    End Class
End Namespace
