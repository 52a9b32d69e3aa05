' Holds the six fixed colors for the color picker's gradient box: two strokes, a gloss color and
' three depth colors. All are SKColor structures set once in the constructor, so there is no null
' case to check and nothing can change them after construction. TopDepth0, TopDepth1 and
' BottomDepth are independent inputs; nothing here relates one to another.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Glossy gradient-box surface appearance for color pickers.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerGradientSurfaceTheme

        Friend Sub New(whiteStroke As SKColor,
                       blackStroke As SKColor,
                       gloss As SKColor,
                       topDepth0 As SKColor,
                       topDepth1 As SKColor,
                       bottomDepth As SKColor)

            Me.WhiteStroke = whiteStroke
            Me.BlackStroke = blackStroke
            Me.Gloss = gloss
            Me.TopDepth0 = topDepth0
            Me.TopDepth1 = topDepth1
            Me.BottomDepth = bottomDepth

        End Sub

        Friend ReadOnly Property WhiteStroke As SKColor
        Friend ReadOnly Property BlackStroke As SKColor
        Friend ReadOnly Property Gloss As SKColor
        Friend ReadOnly Property TopDepth0 As SKColor
        Friend ReadOnly Property TopDepth1 As SKColor
        Friend ReadOnly Property BottomDepth As SKColor

    End Class
End Namespace
