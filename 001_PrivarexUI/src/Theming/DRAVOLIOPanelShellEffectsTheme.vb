Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Panel shell effect layers, stored as given.
    ''' </summary>
    Friend Structure DRAVOLIOPanelShellEffectsTheme

        Friend Sub New(glow As SKColor,
                       sheen As SKColor,
                       wash As SKColor,
                       innerShade As SKColor,
                       accentGlow As SKColor)
            Me.Glow = glow
            Me.Sheen = sheen
            Me.Wash = wash
            Me.InnerShade = innerShade
            Me.AccentGlow = accentGlow
        End Sub

        Friend ReadOnly Glow As SKColor
        Friend ReadOnly Sheen As SKColor
        Friend ReadOnly Wash As SKColor
        Friend ReadOnly InnerShade As SKColor
        Friend ReadOnly AccentGlow As SKColor

    End Structure
End Namespace
