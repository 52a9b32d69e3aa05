Namespace Theming
    ''' <summary>
    ''' Holds the four parts that the ProgressTheme constructor reads, one Friend property per part,
    ''' and does no validation or combining of them.
    ''' </summary>
    Friend NotInheritable Class ProgressThemeRecipe

        ''' <summary>
        ''' No Nothing checks are needed, since all four parts are structures. A default-constructed
        ''' part is accepted as it is, giving zero sizes or transparent colours.
        ''' </summary>
        Friend Sub New(metrics As DRAVOLIOProgressMetricsTheme,
                       track As DRAVOLIOProgressTrackTheme,
                       fill As DRAVOLIOProgressFillTheme,
                       text As DRAVOLIOProgressTextTheme)

            ' Each argument is stored exactly as given, and nothing is checked.
            _metrics = metrics
            _track = track
            _fill = fill
            _text = text

        End Sub

        ''' <summary>
        ''' These properties are Friend, so only code in the same assembly can read the parts.
        ''' ProgressTheme reads them once and exposes them through its public interface properties.
        ''' </summary>
        Friend ReadOnly Property Metrics As DRAVOLIOProgressMetricsTheme
            Get
                Return Me._metrics
            End Get
        End Property

        Friend ReadOnly Property Track As DRAVOLIOProgressTrackTheme
            Get
                Return Me._track
            End Get
        End Property

        Friend ReadOnly Property Fill As DRAVOLIOProgressFillTheme
            Get
                Return Me._fill
            End Get
        End Property

        Friend ReadOnly Property Text As DRAVOLIOProgressTextTheme
            Get
                Return Me._text
            End Get
        End Property

        ''' <summary>
        ''' The fields are ReadOnly and set only by the constructor, so every theme built from the
        ''' same recipe gets the same parts.
        ''' </summary>
        Private ReadOnly _metrics As DRAVOLIOProgressMetricsTheme
        Private ReadOnly _track As DRAVOLIOProgressTrackTheme
        Private ReadOnly _fill As DRAVOLIOProgressFillTheme
        Private ReadOnly _text As DRAVOLIOProgressTextTheme

    End Class
End Namespace
