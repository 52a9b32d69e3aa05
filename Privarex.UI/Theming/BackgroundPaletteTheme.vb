Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' One backdrop palette: base colour, cold tint (gradient start), wash (gradient end) and the
    ''' vignette edge shadow.
    ''' </summary>
    Friend NotInheritable Class BackgroundPaletteTheme
        Implements IMASBackgroundPaletteTheme

        ''' <summary>
        ''' All four arguments share one type, so swapping two still compiles; callers must pass
        ''' them in base, start, end, shadow order.
        ''' </summary>
        Friend Sub New(baseColor As SKColor,
                       gradientStart As SKColor,
                       gradientEnd As SKColor,
                       edgeShadow As SKColor)
            ' Assigning the backing fields here is the only write, so a palette never changes
            ' after construction.
            _BaseBg = baseColor
            _ColdTint = gradientStart
            _WashBase = gradientEnd
            _VignetteBase = edgeShadow
        End Sub

        ''' <summary>
        ''' These are Public because they implement the interface, through which callers read the
        ''' palette.
        ''' </summary>
        Public ReadOnly Property BaseBg As SKColor Implements IMASBackgroundPaletteTheme.BaseBg
        Public ReadOnly Property ColdTint As SKColor Implements IMASBackgroundPaletteTheme.ColdTint
        Public ReadOnly Property WashBase As SKColor Implements IMASBackgroundPaletteTheme.WashBase
        Public ReadOnly Property VignetteBase As SKColor Implements IMASBackgroundPaletteTheme.VignetteBase

    End Class
End Namespace
