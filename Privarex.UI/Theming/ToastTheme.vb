Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Toast family theme; it copies the two parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class ToastTheme
        Implements IMASToastTheme

        Friend Sub New(recipe As ToastThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Text = recipe.Text
            _Tones = recipe.Tones
        End Sub

        Public ReadOnly Property Text As DRAVOLIOToastTextTheme Implements IMASToastTheme.Text
        Public ReadOnly Property Tones As DRAVOLIOToastTonesTheme Implements IMASToastTheme.Tones

    End Class
End Namespace
