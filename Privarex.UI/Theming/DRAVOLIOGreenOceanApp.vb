Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Built-in "Green Ocean" theme: the Green Ocean foundation with the signature families and the matching
    ''' menu bar palette.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGreenOceanApp
        Inherits DRAVOLIOAppThemeBase

        Friend Const ThemeId As String = "green-ocean-dravolio-signature"

        Friend Sub New()
            Me.New(ThemeAssembly.Build(
                New GreenOceanFoundationFactory(),
                New DRAVOLIOSignatureThemeFamiliesFactory(DRAVOLIOSignatureMenuBarPalettePreset.GreenOcean)))
        End Sub

        Private Sub New(parts As ThemeAssembly)
            MyBase.New(ThemeId, "Green Ocean", 1, parts.Foundation, parts.Families)
        End Sub

    End Class
End Namespace
