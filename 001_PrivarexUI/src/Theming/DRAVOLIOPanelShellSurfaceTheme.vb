Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Panel shell body tones: fill stops, wash and cold tint, stored as given. A default instance
    ''' is all transparent.
    ''' </summary>
    Friend Structure DRAVOLIOPanelShellSurfaceTheme

        Friend Sub New(fillTop As SKColor,
                       fill As SKColor,
                       fillBottom As SKColor,
                       wash As SKColor,
                       coldTint As SKColor)
            Me.FillTop = fillTop
            Me.Fill = fill
            Me.FillBottom = fillBottom
            Me.Wash = wash
            Me.ColdTint = coldTint
        End Sub

        Friend ReadOnly FillTop As SKColor
        Friend ReadOnly Fill As SKColor
        Friend ReadOnly FillBottom As SKColor
        Friend ReadOnly Wash As SKColor
        Friend ReadOnly ColdTint As SKColor

    End Structure
End Namespace
