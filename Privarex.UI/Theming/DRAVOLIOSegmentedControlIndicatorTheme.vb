Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Fill stops of the selected segment indicator.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSegmentedControlIndicatorTheme

        ''' <summary>
        ''' Stores the top and bottom stops of the selected-segment fill as passed; nothing checks
        ''' that they differ.
        ''' </summary>
        Friend Sub New(fillTop As SKColor,
                       fillBottom As SKColor)
            _FillTop = fillTop
            _FillBottom = fillBottom
        End Sub

        ''' <summary>
        ''' Both stops are read-only and set only by the constructor.
        ''' </summary>
        Friend ReadOnly Property FillTop As SKColor
        Friend ReadOnly Property FillBottom As SKColor

    End Class
End Namespace
