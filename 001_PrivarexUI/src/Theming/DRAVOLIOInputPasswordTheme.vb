Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Password field mask colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputPasswordTheme

        Friend Sub New(maskHighlight As SKColor,
                       mask As SKColor,
                       maskActive As SKColor,
                       disabledMask As SKColor)
            _MaskHighlight = maskHighlight
            _Mask = mask
            _MaskActive = maskActive
            _DisabledMask = disabledMask
        End Sub

        Friend ReadOnly Property MaskHighlight As SKColor
        Friend ReadOnly Property Mask As SKColor
        Friend ReadOnly Property MaskActive As SKColor
        Friend ReadOnly Property DisabledMask As SKColor

    End Class
End Namespace
