Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Group box family theme; it copies the four parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class GroupBoxTheme
        Implements IMASGroupBoxTheme

        ''' <summary>
        ''' Rejects a Nothing recipe, then copies its four parts. The recipe constructor already
        ''' refuses Nothing for each part, and its properties are read-only, so none of the four
        ''' properties here can be Nothing.
        ''' </summary>
        Friend Sub New(recipe As GroupBoxThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Surface = recipe.Surface
            _TitlePlate = recipe.TitlePlate
            _Text = recipe.Text
            _Separator = recipe.Separator
        End Sub

        ''' <summary>
        ''' Set only in the constructor, so the family theme keeps the parts it was built with and
        ''' does not follow the recipe object afterwards.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOGroupBoxSurfaceTheme Implements IMASGroupBoxTheme.Surface
        Public ReadOnly Property TitlePlate As DRAVOLIOGroupBoxTitlePlateTheme Implements IMASGroupBoxTheme.TitlePlate
        Public ReadOnly Property Text As DRAVOLIOGroupBoxTextTheme Implements IMASGroupBoxTheme.Text
        Public ReadOnly Property Separator As DRAVOLIOGroupBoxSeparatorTheme Implements IMASGroupBoxTheme.Separator

    End Class
End Namespace
