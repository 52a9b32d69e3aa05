Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Media family theme; it copies the six parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class MediaTheme
        Implements IMASMediaTheme

        ''' <summary>
        ''' After the single recipe check, all six parts are read in one pass. MediaThemeRecipe has
        ''' already rejected Nothing parts, so none of these properties can be Nothing.
        ''' </summary>
        Friend Sub New(recipe As MediaThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Shell = recipe.Shell
            _Toolbar = recipe.Toolbar
            _Stage = recipe.Stage
            _Footer = recipe.Footer
            _Control = recipe.Control
            _Text = recipe.Text
        End Sub

        ''' <summary>
        ''' Shell, Toolbar, Stage and Footer share one region type, so the compiler will not catch
        ''' two of them swapped here. Keep each assignment matched to the recipe property of the
        ''' same name.
        ''' </summary>
        Public ReadOnly Property Shell As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Shell
        Public ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Toolbar
        Public ReadOnly Property Stage As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Stage
        Public ReadOnly Property Footer As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Footer
        ''' <summary>
        ''' Control and Text have their own types, so a mix-up between them fails to compile.
        ''' </summary>
        Public ReadOnly Property Control As DRAVOLIOMediaControlTheme Implements IMASMediaTheme.Control
        Public ReadOnly Property Text As DRAVOLIOMediaTextTheme Implements IMASMediaTheme.Text

    End Class
End Namespace
