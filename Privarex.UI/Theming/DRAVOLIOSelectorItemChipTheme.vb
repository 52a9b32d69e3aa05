Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selector item chip body (base stops and rim) and its wash and inner gloss effects.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectorItemChipTheme

        ''' <summary>
        ''' Takes the chip's three body colours, then the wash colour and its separate Byte alpha,
        ''' then the inner gloss colour, its alpha, the fade value and two multipliers.
        ''' </summary>
        Friend Sub New(baseTop As SKColor,
                       baseBottom As SKColor,
                       baseRim As SKColor,
                       washColor As SKColor,
                       washAlpha As Byte,
                       innerGlossColor As SKColor,
                       innerGlossAlpha As Byte,
                       innerGlossFadeT As Single,
                       innerInsetMul As Single,
                       innerRadMul As Single)
            ' Each value is kept exactly as passed, with no clamping, so a negative or NaN Single
            ' is stored unchanged.
            _BaseTop = baseTop
            _BaseBottom = baseBottom
            _BaseRim = baseRim
            _WashColor = washColor
            ' The alphas are typed Byte, so the type alone limits them to 0 through 255.
            _WashAlpha = washAlpha
            _InnerGlossColor = innerGlossColor
            _InnerGlossAlpha = innerGlossAlpha
            _InnerGlossFadeT = innerGlossFadeT
            _InnerInsetMul = innerInsetMul
            _InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' All ten are read-only auto-properties; the segmented control track theme takes the same
        ''' kinds of values in the same order.
        ''' </summary>
        Friend ReadOnly Property BaseTop As SKColor
        Friend ReadOnly Property BaseBottom As SKColor
        Friend ReadOnly Property BaseRim As SKColor
        Friend ReadOnly Property WashColor As SKColor
        Friend ReadOnly Property WashAlpha As Byte
        Friend ReadOnly Property InnerGlossColor As SKColor
        Friend ReadOnly Property InnerGlossAlpha As Byte
        Friend ReadOnly Property InnerGlossFadeT As Single
        Friend ReadOnly Property InnerInsetMul As Single
        Friend ReadOnly Property InnerRadMul As Single

    End Class
End Namespace
