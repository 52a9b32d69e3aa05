Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The tooltip surface and text parts; neither may be Nothing.
    ''' </summary>
    Friend NotInheritable Class TooltipThemeRecipe

        ''' <summary>
        ''' Both parts are checked before either is stored, so a failed construction throws
        ''' ArgumentNullException naming the first argument that is Nothing, surface before text.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOTooltipSurfaceTheme,
                       text As DRAVOLIOTooltipTextTheme)
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            _Surface = surface
            _Text = text
        End Sub

        ''' <summary>
        ''' Both properties are set only in the constructor, so neither is ever Nothing once the
        ''' recipe exists; TooltipTheme copies them without checking again.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOTooltipSurfaceTheme
        Friend ReadOnly Property Text As DRAVOLIOTooltipTextTheme

    End Class
End Namespace
