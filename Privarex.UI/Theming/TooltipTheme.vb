Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Tooltip family theme; it copies the two parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class TooltipTheme
        Implements IMASTooltipTheme

        Friend Sub New(recipe As TooltipThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Surface = recipe.Surface
            _Text = recipe.Text
        End Sub

        Public ReadOnly Property Surface As DRAVOLIOTooltipSurfaceTheme Implements IMASTooltipTheme.Surface
        Public ReadOnly Property Text As DRAVOLIOTooltipTextTheme Implements IMASTooltipTheme.Text

    End Class
End Namespace
