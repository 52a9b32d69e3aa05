Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The check box text and selection parts; neither may be Nothing.
    ''' </summary>
    Friend NotInheritable Class CheckBoxThemeRecipe

        Friend Sub New(text As DRAVOLIOCheckBoxTextTheme,
                       selection As DRAVOLIOCheckBoxSelectionTheme)
            ' Both parts are checked before either is assigned, so a recipe never exists with only
            ' one part set. CheckBoxTheme relies on this and copies both without checking again.
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))
            _Text = text
            _Selection = selection
        End Sub

        Friend ReadOnly Property Text As DRAVOLIOCheckBoxTextTheme
        Friend ReadOnly Property Selection As DRAVOLIOCheckBoxSelectionTheme

    End Class
End Namespace
