Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The tab strip, item, navigation and text parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class TabThemeRecipe

        ''' <summary>
        ''' All four parts are required, because TabTheme reads them without checking again.
        ''' </summary>
        Friend Sub New(strip As DRAVOLIOTabStripTheme,
                       item As DRAVOLIOTabItemTheme,
                       nav As DRAVOLIOTabNavTheme,
                       text As DRAVOLIOTabTextTheme)
            ' The checks run in parameter order, so with item and text both Nothing the exception
            ' names item. No field is set until all four pass.
            If strip Is Nothing Then Throw New ArgumentNullException(NameOf(strip))
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            If nav Is Nothing Then Throw New ArgumentNullException(NameOf(nav))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            ' Every field is assigned only after all the checks succeed.
            _Strip = strip
            _Item = item
            _Nav = nav
            _Text = text
        End Sub

        ''' <summary>
        ''' The constructor is their only writer, so these read-only properties never return
        ''' Nothing.
        ''' </summary>
        Friend ReadOnly Property Strip As DRAVOLIOTabStripTheme
        Friend ReadOnly Property Item As DRAVOLIOTabItemTheme
        Friend ReadOnly Property Nav As DRAVOLIOTabNavTheme
        Friend ReadOnly Property Text As DRAVOLIOTabTextTheme

    End Class
End Namespace
