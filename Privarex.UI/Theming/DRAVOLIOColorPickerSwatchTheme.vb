' Holds a black and a white stroke color for custom swatches, set once in the constructor and read
' through read-only properties. Both are SKColor values, so neither can be Nothing.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Visibility stroke colors for custom color swatches.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerSwatchTheme

        Friend Sub New(blackStroke As SKColor,
                       whiteStroke As SKColor)

            Me.BlackStroke = blackStroke
            Me.WhiteStroke = whiteStroke

        End Sub

        Friend ReadOnly Property BlackStroke As SKColor
        Friend ReadOnly Property WhiteStroke As SKColor

    End Class
End Namespace
