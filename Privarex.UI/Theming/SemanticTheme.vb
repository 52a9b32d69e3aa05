Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Semantic status and navigation tones.
    ''' </summary>
    Friend NotInheritable Class SemanticTheme
        Implements IMASSemanticTheme

        ''' <summary>
        ''' All nine tones are SKColor structures, so none can be Nothing and no checks are made.
        ''' They share one type, so a positional caller can swap, for example, warning and danger
        ''' without any compile error.
        ''' </summary>
        Friend Sub New(success As SKColor,
                       warning As SKColor,
                       danger As SKColor,
                       info As SKColor,
                       muted As SKColor,
                       disabled As SKColor,
                       focusStrong As SKColor,
                       selectionSoft As SKColor,
                       navigationAccent As SKColor)
            ' Each field takes the argument of the same name unchanged. No tone is derived from
            ' another here, such as Disabled from Muted.
            _Success = success
            _Warning = warning
            _Danger = danger
            _Info = info
            _Muted = muted
            _Disabled = disabled
            _FocusStrong = focusStrong
            _SelectionSoft = selectionSoft
            _NavigationAccent = navigationAccent
        End Sub

        ''' <summary>
        ''' The status tones are Success, Warning, Danger and Info. The class sets no contrast or
        ''' ordering rule between them.
        ''' </summary>
        Public ReadOnly Property Success As SKColor Implements IMASSemanticTheme.Success
        Public ReadOnly Property Warning As SKColor Implements IMASSemanticTheme.Warning
        Public ReadOnly Property Danger As SKColor Implements IMASSemanticTheme.Danger
        Public ReadOnly Property Info As SKColor Implements IMASSemanticTheme.Info
        Public ReadOnly Property Muted As SKColor Implements IMASSemanticTheme.Muted
        Public ReadOnly Property Disabled As SKColor Implements IMASSemanticTheme.Disabled
        ''' <summary>
        ''' The focus, selection and navigation tones are likewise stored as given and are read-only
        ''' after construction.
        ''' </summary>
        Public ReadOnly Property FocusStrong As SKColor Implements IMASSemanticTheme.FocusStrong
        Public ReadOnly Property SelectionSoft As SKColor Implements IMASSemanticTheme.SelectionSoft
        Public ReadOnly Property NavigationAccent As SKColor Implements IMASSemanticTheme.NavigationAccent

    End Class
End Namespace
