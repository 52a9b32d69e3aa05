Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Panel shell header tones: three fill stops, sheen layers, the separator and the inner rim,
    ''' stored as given.
    ''' </summary>
    Friend Structure DRAVOLIOPanelShellHeaderTheme

        Friend Sub New(fillTop As SKColor,
                       fillMid As SKColor,
                       fillBottom As SKColor,
                       sheen As SKColor,
                       sheenSoft As SKColor,
                       separator As SKColor,
                       innerRim As SKColor)
            Me.FillTop = fillTop
            Me.FillMid = fillMid
            Me.FillBottom = fillBottom
            Me.Sheen = sheen
            Me.Separator = separator
        End Sub

        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly FillMid As SKColor
        Friend ReadOnly FillBottom As SKColor
        Friend ReadOnly Sheen As SKColor
        Friend ReadOnly Separator As SKColor

    End Structure
End Namespace
