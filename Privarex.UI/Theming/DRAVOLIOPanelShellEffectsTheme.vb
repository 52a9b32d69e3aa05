Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Panel shell effect layers, stored as given.
    ''' </summary>
    Friend Structure DRAVOLIOPanelShellEffectsTheme

        ''' <summary>
        ''' Accepts five effect colours; Glow is the one this structure exposes, stored unchanged.
        ''' </summary>
        Friend Sub New(glow As SKColor,
                       sheen As SKColor,
                       wash As SKColor,
                       innerShade As SKColor,
                       accentGlow As SKColor)
            Me.Glow = glow
        End Sub

        ''' <summary>
        ''' Being a ReadOnly field of a Structure, Glow can be set only in the constructor or left
        ''' at its default.
        ''' </summary>
        Friend ReadOnly Glow As SKColor

    End Structure
End Namespace
