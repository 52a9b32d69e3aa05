Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selected radio fill, ring and dot colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORadioButtonSelectionTheme

        ''' <summary>
        ''' Stores the selected-state fill base, ring base and dot colour unchanged; nothing is
        ''' derived or checked.
        ''' </summary>
        Friend Sub New(fillBase As SKColor,
                       ringBase As SKColor,
                       dotColor As SKColor)
            _FillBase = fillBase
            _RingBase = ringBase
            _DotColor = dotColor
        End Sub

        ''' <summary>
        ''' All three are read-only and fixed after construction.
        ''' </summary>
        Friend ReadOnly Property FillBase As SKColor
        Friend ReadOnly Property RingBase As SKColor
        Friend ReadOnly Property DotColor As SKColor

    End Class
End Namespace
