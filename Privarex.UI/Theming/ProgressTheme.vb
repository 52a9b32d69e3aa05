Imports System.ComponentModel

Namespace Theming
    ''' <summary>
    ''' The attribute only changes how editors list this type; it has no effect at run time.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ProgressTheme
        Implements IMASProgressTheme

        ''' <summary>
        ''' Only the recipe can be Nothing. Its four parts are structures and are copied by value,
        ''' so this theme keeps its own copies.
        ''' </summary>
        Friend Sub New(recipe As ProgressThemeRecipe)

            ' The check comes before any property of the recipe is read, so a missing recipe fails
            ' with the parameter's name instead of a NullReferenceException at recipe.Metrics.
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Each field takes the matching recipe property, one to one. The fields are ReadOnly
            ' and are set only here, so a theme's parts are fixed once it is constructed.
            _metrics = recipe.Metrics
            _track = recipe.Track
            _fill = recipe.Fill
            _text = recipe.Text

        End Sub

        ''' <summary>
        ''' Each interface property returns its field without computing anything, so repeated reads
        ''' give the value set in the constructor.
        ''' </summary>
        Public ReadOnly Property Metrics As DRAVOLIOProgressMetricsTheme Implements IMASProgressTheme.Metrics
            Get
                Return Me._metrics
            End Get
        End Property

        Public ReadOnly Property Track As DRAVOLIOProgressTrackTheme Implements IMASProgressTheme.Track
            Get
                Return Me._track
            End Get
        End Property

        Public ReadOnly Property Fill As DRAVOLIOProgressFillTheme Implements IMASProgressTheme.Fill
            Get
                Return Me._fill
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOProgressTextTheme Implements IMASProgressTheme.Text
            Get
                Return Me._text
            End Get
        End Property

        ''' <summary>
        ''' ReadOnly fields can only be assigned in the constructor above.
        ''' </summary>
        Private ReadOnly _metrics As DRAVOLIOProgressMetricsTheme
        Private ReadOnly _track As DRAVOLIOProgressTrackTheme
        Private ReadOnly _fill As DRAVOLIOProgressFillTheme
        Private ReadOnly _text As DRAVOLIOProgressTextTheme

    End Class
End Namespace
