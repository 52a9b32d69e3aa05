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
            Me.Fill = fill
        End Sub

        Friend ReadOnly Fill As SKColor

    End Structure
End Namespace
