Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Input field border tones.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputBorderTheme

        ''' <summary>
        ''' Stores each of the six border tones as given, with no checks or adjustments; SKColor is
        ''' a value type, so the theme keeps its own copies and later changes to the caller's
        ''' variables do not reach it.
        ''' </summary>
        Friend Sub New(outer As SKColor,
                       innerHighlight As SKColor,
                       hairline As SKColor,
                       readOnlyBorder As SKColor,
                       disabledBorder As SKColor,
                       focusBase As SKColor)
            _Outer = outer
            _InnerHighlight = innerHighlight
            _Hairline = hairline
            _ReadOnlyBorder = readOnlyBorder
            _DisabledBorder = disabledBorder
            _FocusBase = focusBase
        End Sub

        ''' <summary>
        ''' All six properties are read-only and set only in the constructor, so an instance never
        ''' changes after it is built.
        ''' </summary>
        Friend ReadOnly Property Outer As SKColor
        Friend ReadOnly Property InnerHighlight As SKColor
        Friend ReadOnly Property Hairline As SKColor
        Friend ReadOnly Property ReadOnlyBorder As SKColor
        Friend ReadOnly Property DisabledBorder As SKColor
        Friend ReadOnly Property FocusBase As SKColor

    End Class
End Namespace
