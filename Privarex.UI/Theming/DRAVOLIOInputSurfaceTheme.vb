Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Input field surface stops, the material wash, and the read-only stops.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputSurfaceTheme

        ''' <summary>
        ''' Takes two sets of three gradient stops, top, middle and bottom, one set for editable
        ''' fields and one for read-only ones, plus a single material wash.
        ''' </summary>
        Friend Sub New(top As SKColor,
                       mid As SKColor,
                       bot As SKColor,
                       materialWash As SKColor,
                       readOnlyTop As SKColor,
                       readOnlyMid As SKColor,
                       readOnlyBot As SKColor)
            _Top = top
            _Mid = mid
            _Bot = bot
            _MaterialWash = materialWash
            _ReadOnlyTop = readOnlyTop
            _ReadOnlyMid = readOnlyMid
            _ReadOnlyBot = readOnlyBot
        End Sub

        ''' <summary>
        ''' Every property is read-only and assigned only in the constructor, so a surface theme is
        ''' fixed once built.
        ''' </summary>
        Friend ReadOnly Property Top As SKColor
        Friend ReadOnly Property Mid As SKColor
        Friend ReadOnly Property Bot As SKColor
        Friend ReadOnly Property MaterialWash As SKColor
        Friend ReadOnly Property ReadOnlyTop As SKColor
        Friend ReadOnly Property ReadOnlyMid As SKColor
        Friend ReadOnly Property ReadOnlyBot As SKColor

    End Class
End Namespace
