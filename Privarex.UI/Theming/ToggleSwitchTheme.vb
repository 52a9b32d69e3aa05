Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Toggle switch family theme; it copies the three parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class ToggleSwitchTheme
        Implements IMASToggleSwitchTheme

        ''' <summary>
        ''' Takes the three parts from the recipe once; the theme keeps no reference to the recipe
        ''' itself, so it reads nothing from it afterwards.
        ''' </summary>
        Friend Sub New(recipe As ToggleSwitchThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Track = recipe.Track
            _Thumb = recipe.Thumb
            _Text = recipe.Text
        End Sub

        ''' <summary>
        ''' These are read-only auto-properties whose backing fields (_Track, _Thumb, _Text) are set
        ''' only in the constructor, so each stays fixed for the theme's lifetime.
        ''' </summary>
        Public ReadOnly Property Track As DRAVOLIOToggleSwitchTrackTheme Implements IMASToggleSwitchTheme.Track
        Public ReadOnly Property Thumb As DRAVOLIOToggleSwitchThumbTheme Implements IMASToggleSwitchTheme.Thumb
        Public ReadOnly Property Text As DRAVOLIOToggleSwitchTextTheme Implements IMASToggleSwitchTheme.Text

    End Class
End Namespace
