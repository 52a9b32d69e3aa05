Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The group box surface, title plate, text and separator parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class GroupBoxThemeRecipe

        ''' <summary>
        ''' Checks all four parts before storing any. The exception names the first Nothing argument
        ''' in parameter order: passing Nothing for both text and separator reports text.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOGroupBoxSurfaceTheme,
                       titlePlate As DRAVOLIOGroupBoxTitlePlateTheme,
                       text As DRAVOLIOGroupBoxTextTheme,
                       separator As DRAVOLIOGroupBoxSeparatorTheme)
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If titlePlate Is Nothing Then Throw New ArgumentNullException(NameOf(titlePlate))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If separator Is Nothing Then Throw New ArgumentNullException(NameOf(separator))
            _Surface = surface
            _TitlePlate = titlePlate
            _Text = text
            _Separator = separator
        End Sub

        ''' <summary>
        ''' Read-only auto-properties assigned only after all checks pass. Every recipe that exists
        ''' therefore has all four parts set, which GroupBoxTheme relies on when it copies them.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOGroupBoxSurfaceTheme
        Friend ReadOnly Property TitlePlate As DRAVOLIOGroupBoxTitlePlateTheme
        Friend ReadOnly Property Text As DRAVOLIOGroupBoxTextTheme
        Friend ReadOnly Property Separator As DRAVOLIOGroupBoxSeparatorTheme

    End Class
End Namespace
