' Stores the stroke and divider colors for the color preview strip. Both are assigned once in the
' constructor and exposed through read-only properties, with no checks or derivation.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selected color preview strip appearance.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerPreviewTheme

        Friend Sub New(stroke As SKColor,
                       divider As SKColor)

            Me.Stroke = stroke
            Me.Divider = divider

        End Sub

        Friend ReadOnly Property Stroke As SKColor
        Friend ReadOnly Property Divider As SKColor

    End Class
End Namespace
