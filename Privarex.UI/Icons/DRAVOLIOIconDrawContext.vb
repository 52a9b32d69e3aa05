Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Icons

    ''' <summary>
    ''' Everything DRAVOLIOIconPainter needs to draw one glyph: target canvas and rect, scale,
    ''' colour, style and the optional accent behind a Colored glyph.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOIconDrawContext

        Friend Sub New(canvas As SKCanvas, bounds As SKRect, dpi As Single, color As SKColor, style As DRAVOLIOIconStyle, accent As SKColor?)
            Me.Canvas = canvas
            Me.Bounds = bounds
            Me.Dpi = dpi
            Me.Color = color
            Me.Style = style
            Me.Accent = accent
        End Sub

        Friend ReadOnly Property Canvas As SKCanvas
        Friend ReadOnly Property Bounds As SKRect
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property Color As SKColor
        Friend ReadOnly Property Style As DRAVOLIOIconStyle
        Friend ReadOnly Property Accent As SKColor?

    End Class

End Namespace
