Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The seven input parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class InputThemeRecipe

        ''' <summary>
        ''' Validates all seven parts in parameter order before storing any. Construction either
        ''' throws ArgumentNullException naming the first Nothing argument, or yields a recipe with
        ''' all seven parts set. For example, Nothing for both search and numeric reports search.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOInputSurfaceTheme,
                       border As DRAVOLIOInputBorderTheme,
                       text As DRAVOLIOInputTextTheme,
                       states As DRAVOLIOInputStateTheme,
                       search As DRAVOLIOInputSearchTheme,
                       password As DRAVOLIOInputPasswordTheme,
                       numeric As DRAVOLIOInputNumericTheme)
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If border Is Nothing Then Throw New ArgumentNullException(NameOf(border))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            If states Is Nothing Then Throw New ArgumentNullException(NameOf(states))
            If search Is Nothing Then Throw New ArgumentNullException(NameOf(search))
            If password Is Nothing Then Throw New ArgumentNullException(NameOf(password))
            If numeric Is Nothing Then Throw New ArgumentNullException(NameOf(numeric))
            _Surface = surface
            _Border = border
            _Text = text
            _States = states
            _Search = search
            _Password = password
            _Numeric = numeric
        End Sub

        ''' <summary>
        ''' Read-only auto-properties assigned only in the constructor, after every check. Code that
        ''' receives an InputThemeRecipe can therefore read each part without its own Nothing check.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOInputSurfaceTheme
        Friend ReadOnly Property Border As DRAVOLIOInputBorderTheme
        Friend ReadOnly Property Text As DRAVOLIOInputTextTheme
        Friend ReadOnly Property States As DRAVOLIOInputStateTheme
        Friend ReadOnly Property Search As DRAVOLIOInputSearchTheme
        Friend ReadOnly Property Password As DRAVOLIOInputPasswordTheme
        Friend ReadOnly Property Numeric As DRAVOLIOInputNumericTheme

    End Class
End Namespace
