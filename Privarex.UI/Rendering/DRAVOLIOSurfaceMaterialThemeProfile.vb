Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Material colours of a surface, all taken from the frame: gradient stops, wash, cold tint,
    ''' accent, line, glow, edge and shadow.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialThemeProfile

        Friend Sub New(top As SKColor, mid As SKColor, bottom As SKColor,
                       wash As SKColor, coldTint As SKColor, accent As SKColor, line As SKColor,
                       glow As SKColor, edge As SKColor, shadowBase As SKColor)
            Me.Top = top
            Me.Mid = mid
            Me.Bottom = bottom
            Me.ColdTint = coldTint
            Me.Accent = accent
            Me.Line = line
            Me.Glow = glow
        End Sub

        Friend ReadOnly Property Top As SKColor
        Friend ReadOnly Property Mid As SKColor
        Friend ReadOnly Property Bottom As SKColor
        Friend ReadOnly Property ColdTint As SKColor
        Friend ReadOnly Property Accent As SKColor
        Friend ReadOnly Property Line As SKColor
        Friend ReadOnly Property Glow As SKColor

    End Class

End Namespace
