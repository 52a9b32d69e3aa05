Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Toggle switch thumb fill and border, off, on and disabled.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToggleSwitchThumbTheme

        ''' <summary>
        ''' Takes a fill then a border for each state, in the order off, on, disabled. All six are
        ''' SKColor, so the pairing is kept only by argument position, and a swap compiles without
        ''' complaint.
        ''' </summary>
        Friend Sub New(offFill As SKColor,
                       offBorder As SKColor,
                       onFill As SKColor,
                       onBorder As SKColor,
                       disabledFill As SKColor,
                       disabledBorder As SKColor)
            _OffFill = offFill
            _OffBorder = offBorder
            _OnFill = onFill
            _OnBorder = onBorder
            _DisabledFill = disabledFill
            _DisabledBorder = disabledBorder
        End Sub

        ''' <summary>
        ''' Read-only auto-properties set once in the constructor. As value-type colours, they leave
        ''' the thumb theme unchanged whichever state the switch is in.
        ''' </summary>
        Friend ReadOnly Property OffFill As SKColor
        Friend ReadOnly Property OffBorder As SKColor
        Friend ReadOnly Property OnFill As SKColor
        Friend ReadOnly Property OnBorder As SKColor
        Friend ReadOnly Property DisabledFill As SKColor
        Friend ReadOnly Property DisabledBorder As SKColor

    End Class
End Namespace
