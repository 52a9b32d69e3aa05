Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The primary and subtle card palettes, in that order; neither may be Nothing.
    ''' </summary>
    Friend NotInheritable Class CardsThemeRecipe

        Friend Sub New(primary As CardVisualPalette,
                       subtle As CardVisualPalette)
            If primary Is Nothing Then Throw New ArgumentNullException(NameOf(primary))
            If subtle Is Nothing Then Throw New ArgumentNullException(NameOf(subtle))
            _Primary = primary
            _Subtle = subtle
        End Sub

        Friend ReadOnly Property Primary As CardVisualPalette
        Friend ReadOnly Property Subtle As CardVisualPalette

    End Class
End Namespace
