Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Cards family theme. The primary palette is the default card look and the subtle palette the
    ''' secondary one.
    ''' </summary>
    Friend NotInheritable Class CardsTheme
        Implements IMASCardsTheme

        Friend Sub New(recipe As CardsThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Visuals = New DRAVOLIOCardsVisualSet(recipe.Primary, recipe.Subtle)
        End Sub

        Public ReadOnly Property Visuals As DRAVOLIOCardsVisualSet Implements IMASCardsTheme.Visuals

    End Class
End Namespace
