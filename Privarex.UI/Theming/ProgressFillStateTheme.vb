' Holds the top, mid and bottom colors of one progress fill state; DRAVOLIOProgressFillTheme keeps
' four of these.
Imports SkiaSharp

Namespace Theming
    Friend Structure ProgressFillStateTheme

        Friend ReadOnly Top As SKColor
        Friend ReadOnly Mid As SKColor
        Friend ReadOnly Bottom As SKColor

        Friend Sub New(top As SKColor, mid As SKColor, bottom As SKColor)

            Me.Top = top
            Me.Mid = mid
            Me.Bottom = bottom

        End Sub

    End Structure
End Namespace
