' Carries the previously current theme and the newly applied one to changed-theme subscribers.
' TryApplyThemeCore builds one instance per change and passes that same object to the Core event,
' the public handler list and the plain-named event.
Namespace Theming
Partial Friend NotInheritable Class ThemeManager
    Friend NotInheritable Class CurrentThemeChangedEventArgs
        Inherits EventArgs
        Private _OldTheme As IMASAppTheme
        Private _NewTheme As IMASAppTheme

        ''' <summary>
        ''' OldTheme comes from the theme current before the switch, and it is never the same
        ''' instance as NewTheme because an unchanged selection raises nothing.
        ''' </summary>
        Friend Sub New(ByVal oldTheme As IMASAppTheme, ByVal newTheme As IMASAppTheme)
            _OldTheme = oldTheme
            _NewTheme = newTheme
        End Sub

        Friend ReadOnly Property OldTheme As IMASAppTheme
            Get
                Return _OldTheme
            End Get
        End Property

        Friend ReadOnly Property NewTheme As IMASAppTheme
            Get
                Return _NewTheme
            End Get
        End Property
    End Class
End Class
End Namespace
