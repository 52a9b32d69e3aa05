Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' List family theme; it copies the three parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class ListTheme
        Implements IMASListTheme

        ''' <summary>
        ''' Only the recipe itself needs a Nothing check here. ListThemeRecipe already refuses a
        ''' Nothing part, so all three properties below are set once this constructor returns.
        ''' </summary>
        Friend Sub New(recipe As ListThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Surface = recipe.Surface
            _RowSurface = recipe.RowSurface
            _RowText = recipe.RowText
        End Sub

        ''' <summary>
        ''' The backing fields (_Surface, _RowSurface, _RowText) are written only in the
        ''' constructor. The interface members expose them read-only.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOListSurfaceTheme Implements IMASListTheme.Surface
        Public ReadOnly Property RowSurface As DRAVOLIOListRowSurfaceTheme Implements IMASListTheme.RowSurface
        Public ReadOnly Property RowText As DRAVOLIOListRowTextTheme Implements IMASListTheme.RowText

    End Class
End Namespace
