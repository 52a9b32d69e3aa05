Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Segment text colours, idle and selected.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSegmentedControlTextTheme

        ''' <summary>
        ''' Keeps the idle and selected segment text colours unchanged, with no contrast or validity
        ''' checks.
        ''' </summary>
        Friend Sub New(idle As SKColor,
                       selected As SKColor)
            _Idle = idle
            _Selected = selected
        End Sub

        ''' <summary>
        ''' Read-only, so both colours are fixed once the constructor has run.
        ''' </summary>
        Friend ReadOnly Property Idle As SKColor
        Friend ReadOnly Property Selected As SKColor

    End Class
End Namespace
