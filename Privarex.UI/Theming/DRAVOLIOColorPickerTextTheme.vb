' Provides the normal and disabled colors for the color picker's text. Both are stored unchanged
' from the constructor arguments and never modified afterward, since both properties are
' read-only.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Primary hex-label text states for color pickers.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerTextTheme

        Friend Sub New(normal As SKColor,
                       disabled As SKColor)

            Me.Normal = normal
            Me.Disabled = disabled

        End Sub

        Friend ReadOnly Property Normal As SKColor
        Friend ReadOnly Property Disabled As SKColor

    End Class
End Namespace
