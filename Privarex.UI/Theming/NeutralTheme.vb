Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Neutral surface, border and metallic tones.
    ''' </summary>
    Friend NotInheritable Class NeutralTheme
        Implements IMASNeutralTheme

        ''' <summary>
        ''' Unlike the recipe-based family themes, this class takes its colours directly. SKColor is
        ''' a structure, so no argument can be Nothing and there is nothing to check. All nine
        ''' parameters share one type, so a positional caller can reorder them without a compile
        ''' error.
        ''' </summary>
        Friend Sub New(surface0 As SKColor,
                       surface1 As SKColor,
                       surface2 As SKColor,
                       surface3 As SKColor,
                       borderSubtle As SKColor,
                       borderDefault As SKColor,
                       borderStrong As SKColor,
                       metallicSoft As SKColor,
                       metallicEdge As SKColor)
            ' Each field takes the argument of the same name unchanged. No tone is derived from
            ' another, so a wrong colour here shows exactly what the caller passed.
            _Surface0 = surface0
            _Surface1 = surface1
            _Surface2 = surface2
            _Surface3 = surface3
            _BorderSubtle = borderSubtle
            _BorderDefault = borderDefault
            _BorderStrong = borderStrong
            _MetallicSoft = metallicSoft
            _MetallicEdge = metallicEdge
        End Sub

        ''' <summary>
        ''' The code enforces no ordering among Surface0 to Surface3, such as one being lighter than
        ''' the next. Any ordering comes from whoever builds the theme.
        ''' </summary>
        Public ReadOnly Property Surface0 As SKColor Implements IMASNeutralTheme.Surface0
        Public ReadOnly Property Surface1 As SKColor Implements IMASNeutralTheme.Surface1
        Public ReadOnly Property Surface2 As SKColor Implements IMASNeutralTheme.Surface2
        Public ReadOnly Property Surface3 As SKColor Implements IMASNeutralTheme.Surface3
        ''' <summary>
        ''' The border and metallic tones are likewise stored as given, with no contrast or relation
        ''' checked against the surfaces.
        ''' </summary>
        Public ReadOnly Property BorderSubtle As SKColor Implements IMASNeutralTheme.BorderSubtle
        Public ReadOnly Property BorderDefault As SKColor Implements IMASNeutralTheme.BorderDefault
        Public ReadOnly Property BorderStrong As SKColor Implements IMASNeutralTheme.BorderStrong
        Public ReadOnly Property MetallicSoft As SKColor Implements IMASNeutralTheme.MetallicSoft
        Public ReadOnly Property MetallicEdge As SKColor Implements IMASNeutralTheme.MetallicEdge

    End Class
End Namespace
