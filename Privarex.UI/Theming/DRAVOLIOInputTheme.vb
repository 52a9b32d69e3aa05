Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Input family theme; it copies the seven parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputTheme
        Implements IMASInputTheme

        ''' <summary>
        ''' Builds the input theme by copying the seven part references out of the recipe once, at
        ''' construction.
        ''' </summary>
        Friend Sub New(recipe As InputThemeRecipe)
            ' A missing recipe fails fast with ArgumentNullException; the parts themselves are not
            ' checked, so a Nothing part is stored and later returned as Nothing.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            ' The parts are class instances, so this theme shares them with the recipe; replacing
            ' a part on the recipe afterwards does not affect this theme.
            _Surface = recipe.Surface
            _Border = recipe.Border
            _Text = recipe.Text
            _States = recipe.States
            _Search = recipe.Search
            _Password = recipe.Password
            _Numeric = recipe.Numeric
        End Sub

        ''' <summary>
        ''' Each property satisfies one IMASInputTheme member directly.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOInputSurfaceTheme Implements IMASInputTheme.Surface
        Public ReadOnly Property Border As DRAVOLIOInputBorderTheme Implements IMASInputTheme.Border
        Public ReadOnly Property Text As DRAVOLIOInputTextTheme Implements IMASInputTheme.Text
        Public ReadOnly Property States As DRAVOLIOInputStateTheme Implements IMASInputTheme.States
        Public ReadOnly Property Search As DRAVOLIOInputSearchTheme Implements IMASInputTheme.Search
        Public ReadOnly Property Password As DRAVOLIOInputPasswordTheme Implements IMASInputTheme.Password
        Public ReadOnly Property Numeric As DRAVOLIOInputNumericTheme Implements IMASInputTheme.Numeric

    End Class
End Namespace
