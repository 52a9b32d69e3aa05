Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Radio button family theme; it copies the two parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class RadioButtonTheme
        Implements IMASRadioButtonTheme

        Friend Sub New(recipe As RadioButtonThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Text = recipe.Text
            _Selection = recipe.Selection
        End Sub

        Public ReadOnly Property Text As DRAVOLIORadioButtonTextTheme Implements IMASRadioButtonTheme.Text
        Public ReadOnly Property Selection As DRAVOLIORadioButtonSelectionTheme Implements IMASRadioButtonTheme.Selection

    End Class
End Namespace
