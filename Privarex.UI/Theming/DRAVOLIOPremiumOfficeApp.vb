Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Built-in "Premium Office" theme: the Premium Office foundation with the signature families and the matching
    ''' menu bar palette.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPremiumOfficeApp
        Inherits DRAVOLIOAppThemeBase

        Friend Const ThemeId As String = "premium-office-dravolio-signature"

        Friend Sub New()
            Me.New(ThemeAssembly.Build(
                New PremiumOfficeFoundationFactory(),
                New DRAVOLIOSignatureThemeFamiliesFactory(DRAVOLIOSignatureMenuBarPalettePreset.PremiumOffice)))
        End Sub

        Private Sub New(parts As ThemeAssembly)
            MyBase.New(ThemeId, "Premium Office", 1, parts.Foundation, parts.Families)
        End Sub

    End Class
End Namespace
