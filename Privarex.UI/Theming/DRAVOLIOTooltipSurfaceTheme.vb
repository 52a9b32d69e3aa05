Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Surface colours of the tooltip bubble. Arrow colours are optional; left unset (alpha 0),
    ''' the renderer uses the bubble's bottom colour and outer border.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipSurfaceTheme

        ''' <summary>
        ''' arrowFill and arrowStroke are Optional with Nothing as their default. For the SKColor
        ''' structure, Nothing means its default value, so callers that leave them out get the unset
        ''' arrow colours.
        ''' </summary>
        Friend Sub New(surfaceTop As SKColor, surfaceMid As SKColor, surfaceBot As SKColor,
                       materialWash As SKColor, borderOuter As SKColor, borderInner As SKColor,
                       glossTop As SKColor, seamGlow As SKColor, seamShadow As SKColor,
                       seamLine As SKColor, shadowDepth As SKColor,
                       Optional arrowFill As SKColor = Nothing,
                       Optional arrowStroke As SKColor = Nothing)
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBot = surfaceBot
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            ' The arrow colours are stored exactly as received, with no fallback applied here.
            ' Replacing an unset arrow colour is left to whoever reads ArrowFill and ArrowStroke,
            ' so they must test for the unset case themselves.
            Me.ArrowFill = arrowFill
            Me.ArrowStroke = arrowStroke
        End Sub

        ''' <summary>
        ''' Read-only auto-properties assigned only in the constructor, through Me, which VB allows
        ''' for ReadOnly auto-properties inside a constructor.
        ''' </summary>
        Friend ReadOnly Property SurfaceTop As SKColor
        Friend ReadOnly Property SurfaceMid As SKColor
        Friend ReadOnly Property SurfaceBot As SKColor
        Friend ReadOnly Property BorderOuter As SKColor
        Friend ReadOnly Property BorderInner As SKColor
        Friend ReadOnly Property ArrowFill As SKColor
        Friend ReadOnly Property ArrowStroke As SKColor

    End Class
End Namespace
