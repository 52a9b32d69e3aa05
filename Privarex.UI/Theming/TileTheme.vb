Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Tile family theme; it copies the three parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class TileTheme
        Implements IMASTileTheme

        ''' <summary>
        ''' Only the recipe reference is checked. TileThemeRecipe already refuses Nothing parts, so
        ''' Surface, Text and Icon are all set.
        ''' </summary>
        Friend Sub New(recipe As TileThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Surface = recipe.Surface
            _Text = recipe.Text
            _Icon = recipe.Icon
        End Sub

        ''' <summary>
        ''' The backing fields are written only in the constructor and exposed read-only through the
        ''' interface.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOTileSurfaceTheme Implements IMASTileTheme.Surface
        Public ReadOnly Property Text As DRAVOLIOTileTextTheme Implements IMASTileTheme.Text
        Public ReadOnly Property Icon As DRAVOLIOTileIconTheme Implements IMASTileTheme.Icon

    End Class
End Namespace
