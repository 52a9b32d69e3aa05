Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The list surface, row surface and row text parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class ListThemeRecipe

        ''' <summary>
        ''' All three parts are required, because ListTheme reads each of them without checking
        ''' again.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOListSurfaceTheme,
                       rowSurface As DRAVOLIOListRowSurfaceTheme,
                       rowText As DRAVOLIOListRowTextTheme)
            ' The checks run in parameter order before any field is set. If surface and rowText
            ' are both Nothing, the exception names surface, and no half-filled recipe is built.
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If rowSurface Is Nothing Then Throw New ArgumentNullException(NameOf(rowSurface))
            If rowText Is Nothing Then Throw New ArgumentNullException(NameOf(rowText))
            _Surface = surface
            _RowSurface = rowSurface
            _RowText = rowText
        End Sub

        ''' <summary>
        ''' The constructor is the only writer of these properties, so a built recipe never returns
        ''' Nothing from them.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOListSurfaceTheme
        Friend ReadOnly Property RowSurface As DRAVOLIOListRowSurfaceTheme
        Friend ReadOnly Property RowText As DRAVOLIOListRowTextTheme

    End Class
End Namespace
