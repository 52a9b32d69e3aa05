Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The radio button text and selection parts; neither may be Nothing.
    ''' </summary>
    Friend NotInheritable Class RadioButtonThemeRecipe

        ''' <summary>
        ''' Text is checked before selection, so if both are Nothing the exception names text.
        ''' Neither field is stored until both checks pass.
        ''' </summary>
        Friend Sub New(text As DRAVOLIORadioButtonTextTheme,
                       selection As DRAVOLIORadioButtonSelectionTheme)
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))
            _Text = text
            _Selection = selection
        End Sub

        ''' <summary>
        ''' The constructor is the only writer of these properties, so RadioButtonTheme can read
        ''' them without checking for Nothing.
        ''' </summary>
        Friend ReadOnly Property Text As DRAVOLIORadioButtonTextTheme
        Friend ReadOnly Property Selection As DRAVOLIORadioButtonSelectionTheme

    End Class
End Namespace
