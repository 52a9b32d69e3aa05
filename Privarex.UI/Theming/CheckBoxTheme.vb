Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Check box family theme; it copies the two parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class CheckBoxTheme
        Implements IMASCheckBoxTheme

        Friend Sub New(recipe As CheckBoxThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Text = recipe.Text
            _Selection = recipe.Selection
        End Sub

        Public ReadOnly Property Text As DRAVOLIOCheckBoxTextTheme Implements IMASCheckBoxTheme.Text
        Public ReadOnly Property Selection As DRAVOLIOCheckBoxSelectionTheme Implements IMASCheckBoxTheme.Selection

    End Class
End Namespace
