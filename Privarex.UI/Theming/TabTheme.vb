Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Tab family theme; it copies the four parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class TabTheme
        Implements IMASTabTheme

        ''' <summary>
        ''' Only the recipe needs a Nothing check. TabThemeRecipe already rejects Nothing parts, so
        ''' Strip, Item, Nav and Text are all set after this constructor returns.
        ''' </summary>
        Friend Sub New(recipe As TabThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Strip = recipe.Strip
            _Item = recipe.Item
            _Nav = recipe.Nav
            _Text = recipe.Text
        End Sub

        ''' <summary>
        ''' The backing fields are written only in the constructor. The interface members expose
        ''' them read-only.
        ''' </summary>
        Public ReadOnly Property Strip As DRAVOLIOTabStripTheme Implements IMASTabTheme.Strip
        Public ReadOnly Property Item As DRAVOLIOTabItemTheme Implements IMASTabTheme.Item
        Public ReadOnly Property Nav As DRAVOLIOTabNavTheme Implements IMASTabTheme.Nav
        Public ReadOnly Property Text As DRAVOLIOTabTextTheme Implements IMASTabTheme.Text

    End Class
End Namespace
