Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The tile surface, text and icon parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class TileThemeRecipe

        ''' <summary>
        ''' All three parts are required, because TileTheme reads them without checking again.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOTileSurfaceTheme,
                       text As DRAVOLIOTileTextTheme,
                       icon As DRAVOLIOTileIconTheme)
            ' The checks run in parameter order, so with surface and icon both Nothing the
            ' exception names surface. Nothing is stored until all pass.
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If icon Is Nothing Then Throw New ArgumentNullException(NameOf(icon))
            _Surface = surface
            _Text = text
            _Icon = icon
        End Sub

        ''' <summary>
        ''' The constructor is their only writer, so none of these properties returns Nothing.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOTileSurfaceTheme
        Friend ReadOnly Property Text As DRAVOLIOTileTextTheme
        Friend ReadOnly Property Icon As DRAVOLIOTileIconTheme

    End Class
End Namespace
