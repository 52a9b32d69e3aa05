Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The default and secondary card palettes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCardsVisualSet

        ''' <summary>
        ''' No null checks here. CardsTheme passes palettes that CardsThemeRecipe has already
        ''' rejected when Nothing, but other callers get no such guard.
        ''' </summary>
        Friend Sub New(defaultPalette As CardVisualPalette,
                       secondaryPalette As CardVisualPalette)
            _DefaultPalette = defaultPalette
            _SecondaryPalette = secondaryPalette
        End Sub

        Friend ReadOnly Property DefaultPalette As CardVisualPalette
        Friend ReadOnly Property SecondaryPalette As CardVisualPalette

    End Class
End Namespace
