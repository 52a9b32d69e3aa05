Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Input text colours: normal, disabled, placeholder and read-only.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputTextTheme

        ''' <summary>
        ''' Stores the normal, disabled, placeholder and read-only text colours exactly as passed,
        ''' with no checks or derivation.
        ''' </summary>
        Friend Sub New(normal As SKColor,
                       disabled As SKColor,
                       placeholder As SKColor,
                       readOnlyText As SKColor)
            _Normal = normal
            _Disabled = disabled
            _Placeholder = placeholder
            _ReadOnlyText = readOnlyText
        End Sub

        ''' <summary>
        ''' Each colour is read-only and set only by the constructor, so the text theme cannot
        ''' change after creation.
        ''' </summary>
        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Disabled As SKColor
        Friend ReadOnly Property Placeholder As SKColor
        Friend ReadOnly Property ReadOnlyText As SKColor

    End Class
End Namespace
