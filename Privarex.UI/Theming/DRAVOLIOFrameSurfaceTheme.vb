' Holds fourteen SkiaSharp colors that describe a frame surface and hands them out through
' IMASFrameSurfaceTheme. The constructor copies each argument into the backing field of a
' read-only auto-property. It runs no checks and derives no values, so an instance is fixed once
' built.
Imports SkiaSharp

Namespace Theming
Friend NotInheritable Class DRAVOLIOFrameSurfaceTheme
    Implements IMASFrameSurfaceTheme

    ''' <summary>
    ''' The arguments are positional and all SKColor, so two swapped arguments still compile and
    ''' only show up as wrong colors on screen; keep callers in this exact order.
    ''' </summary>
    Friend Sub New(
    fallbackFill As SKColor,
    borderHairline As SKColor,
    separatorHairline As SKColor,
    surfaceTop As SKColor,
    surfaceMid As SKColor,
    surfaceBot As SKColor,
    materialWash As SKColor,
    coldTint As SKColor,
    borderOuter As SKColor,
    borderInner As SKColor,
    shadowBase As SKColor,
    borderAccent As SKColor,
    topLift As SKColor,
    bottomAnchor As SKColor)
        _FallbackFill = fallbackFill
        _BorderHairline = borderHairline
        _SeparatorHairline = separatorHairline
        _SurfaceTop = surfaceTop
        _SurfaceMid = surfaceMid
        _SurfaceBot = surfaceBot
        _MaterialWash = materialWash
        _ColdTint = coldTint
        _BorderOuter = borderOuter
        _BorderInner = borderInner
        _ShadowBase = shadowBase
        _BorderAccent = borderAccent
        _TopLift = topLift
        _BottomAnchor = bottomAnchor
    End Sub

    ''' <summary>
    ''' These are read-only auto-properties whose backing fields (_FallbackFill and the rest) are
    ''' written only in the constructor; SKColor is a value type, so each read returns a copy.
    ''' </summary>
    Public ReadOnly Property FallbackFill As SKColor Implements IMASFrameSurfaceTheme.FallbackFill
    Public ReadOnly Property BorderHairline As SKColor Implements IMASFrameSurfaceTheme.BorderHairline
    Public ReadOnly Property SeparatorHairline As SKColor Implements IMASFrameSurfaceTheme.SeparatorHairline
    Public ReadOnly Property SurfaceTop As SKColor Implements IMASFrameSurfaceTheme.SurfaceTop
    Public ReadOnly Property SurfaceMid As SKColor Implements IMASFrameSurfaceTheme.SurfaceMid
    Public ReadOnly Property SurfaceBot As SKColor Implements IMASFrameSurfaceTheme.SurfaceBot
    Public ReadOnly Property MaterialWash As SKColor Implements IMASFrameSurfaceTheme.MaterialWash
    Public ReadOnly Property ColdTint As SKColor Implements IMASFrameSurfaceTheme.ColdTint
    Public ReadOnly Property BorderOuter As SKColor Implements IMASFrameSurfaceTheme.BorderOuter
    Public ReadOnly Property BorderInner As SKColor Implements IMASFrameSurfaceTheme.BorderInner
    Public ReadOnly Property ShadowBase As SKColor Implements IMASFrameSurfaceTheme.ShadowBase
    Public ReadOnly Property BorderAccent As SKColor Implements IMASFrameSurfaceTheme.BorderAccent
    Public ReadOnly Property TopLift As SKColor Implements IMASFrameSurfaceTheme.TopLift
    Public ReadOnly Property BottomAnchor As SKColor Implements IMASFrameSurfaceTheme.BottomAnchor

End Class
End Namespace
