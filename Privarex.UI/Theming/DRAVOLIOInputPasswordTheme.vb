Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Password field mask colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputPasswordTheme

        ''' <summary>
        ''' Accepts the highlight, resting, active and disabled mask colours of a password field.
        ''' </summary>
        Friend Sub New(maskHighlight As SKColor,
                       mask As SKColor,
                       maskActive As SKColor,
                       disabledMask As SKColor)
            _Mask = mask
        End Sub

        ''' <summary>
        ''' Returns the mask argument exactly as it was passed to the constructor.
        ''' </summary>
        Friend ReadOnly Property Mask As SKColor

    End Class
End Namespace
