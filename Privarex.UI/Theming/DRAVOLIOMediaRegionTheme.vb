Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Colours of one media region (shell, toolbar, stage, footer): three surface bands, two
    ''' borders, sheen, shadow and the accent.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaRegionTheme

        ''' <summary>
        ''' Takes eight colours in summary order: three surface bands top to bottom, outer then
        ''' inner border, sheen, shadow and accent; all are SKColor, so misordered arguments still
        ''' compile.
        ''' </summary>
        Friend Sub New(surfaceTop As SKColor, surfaceMid As SKColor, surfaceBottom As SKColor,
                       borderOuter As SKColor, borderInner As SKColor, sheen As SKColor,
                       shadow As SKColor, accent As SKColor)
            ' Each argument is stored unchanged and no colour is derived from another; for
            ' example, the middle band is not blended from the top and bottom ones.
            Me.SurfaceTop = surfaceTop
            Me.SurfaceMid = surfaceMid
            Me.SurfaceBottom = surfaceBottom
            Me.BorderOuter = borderOuter
            Me.BorderInner = borderInner
            Me.Sheen = sheen
            Me.Shadow = shadow
            Me.Accent = accent
        End Sub

        ''' <summary>
        ''' Read-only auto-properties assigned only in the constructor.
        ''' </summary>
        Friend ReadOnly Property SurfaceTop As SKColor
        Friend ReadOnly Property SurfaceMid As SKColor
        Friend ReadOnly Property SurfaceBottom As SKColor
        Friend ReadOnly Property BorderOuter As SKColor
        Friend ReadOnly Property BorderInner As SKColor
        Friend ReadOnly Property Sheen As SKColor
        Friend ReadOnly Property Shadow As SKColor
        Friend ReadOnly Property Accent As SKColor

    End Class
End Namespace
