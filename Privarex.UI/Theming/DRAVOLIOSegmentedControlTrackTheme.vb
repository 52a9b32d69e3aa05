Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Segmented control track fill, rim and its wash and inner gloss effects (same shape as the
    ''' selector item chip).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSegmentedControlTrackTheme

        ''' <summary>
        ''' Takes the same ten values in the same order as the selector item chip constructor, with
        ''' the fill stops and rim in place of the chip's base stops and rim.
        ''' </summary>
        Friend Sub New(fillTop As SKColor,
                       fillBottom As SKColor,
                       rimColor As SKColor,
                       washColor As SKColor,
                       washAlpha As Byte,
                       innerGlossColor As SKColor,
                       innerGlossAlpha As Byte,
                       innerGlossFadeT As Single,
                       innerInsetMul As Single,
                       innerRadMul As Single)
            ' Every value is stored as given, with no clamping or validation, so any Single,
            ' including a negative, zero or NaN multiplier, is kept as is.
            _FillTop = fillTop
            _FillBottom = fillBottom
            _RimColor = rimColor
            _WashColor = washColor
            ' The alphas are Bytes, so the type alone keeps them within 0 through 255.
            _WashAlpha = washAlpha
            _InnerGlossColor = innerGlossColor
            _InnerGlossAlpha = innerGlossAlpha
            _InnerGlossFadeT = innerGlossFadeT
            _InnerInsetMul = innerInsetMul
            _InnerRadMul = innerRadMul
        End Sub

        ''' <summary>
        ''' All ten properties are read-only and assigned only in the constructor, so a track theme
        ''' is fixed once built.
        ''' </summary>
        Friend ReadOnly Property FillTop As SKColor
        Friend ReadOnly Property FillBottom As SKColor
        Friend ReadOnly Property RimColor As SKColor
        Friend ReadOnly Property WashColor As SKColor
        Friend ReadOnly Property WashAlpha As Byte
        Friend ReadOnly Property InnerGlossColor As SKColor
        Friend ReadOnly Property InnerGlossAlpha As Byte
        Friend ReadOnly Property InnerGlossFadeT As Single
        Friend ReadOnly Property InnerInsetMul As Single
        Friend ReadOnly Property InnerRadMul As Single

    End Class
End Namespace
