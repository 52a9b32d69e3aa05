' Groups six SkiaSharp colors into one palette object whose ReadOnly fields are set only by the
' constructor and cannot change afterwards.
Imports SkiaSharp

Namespace Rendering

    Friend NotInheritable Class DRAVOLIOSurfaceMaterialPalette

        Friend ReadOnly Top As SKColor
        Friend ReadOnly Mid As SKColor
        Friend ReadOnly Bottom As SKColor
        Friend ReadOnly Accent As SKColor
        Friend ReadOnly Line As SKColor
        Friend ReadOnly Glow As SKColor

        ''' <summary>
        ''' Every parameter is an SKColor taken by position, so swapped arguments still compile and
        ''' only show up as wrong colors.
        ''' </summary>
        Friend Sub New(topColor As SKColor,
                   midColor As SKColor,
                   bottomColor As SKColor,
                   accentColor As SKColor,
                   lineColor As SKColor,
                   glowColor As SKColor)
            Me.Top = topColor
            Me.Mid = midColor
            Me.Bottom = bottomColor
            Me.Accent = accentColor
            Me.Line = lineColor
            Me.Glow = glowColor
        End Sub

    End Class

End Namespace
