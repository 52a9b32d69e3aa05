Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The toast text and tone parts; neither may be Nothing.
    ''' </summary>
    Friend NotInheritable Class ToastThemeRecipe

        ''' <summary>
        ''' Both parts are required, because ToastTheme reads them without checking again.
        ''' </summary>
        Friend Sub New(text As DRAVOLIOToastTextTheme,
                       tones As DRAVOLIOToastTonesTheme)
            ' Text is checked before tones, so if both are Nothing the exception names text.
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If tones Is Nothing Then Throw New ArgumentNullException(NameOf(tones))
            _Text = text
            _Tones = tones
        End Sub

        ''' <summary>
        ''' These properties are set only by the constructor and are never Nothing.
        ''' </summary>
        Friend ReadOnly Property Text As DRAVOLIOToastTextTheme
        Friend ReadOnly Property Tones As DRAVOLIOToastTonesTheme

    End Class
End Namespace
