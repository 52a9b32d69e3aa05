Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Text colours of media surfaces.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaTextTheme

        ''' <summary>
        ''' Stores the primary, secondary, muted and disabled text colours exactly as passed,
        ''' without checks or derivation.
        ''' </summary>
        Friend Sub New(primary As SKColor, secondary As SKColor, muted As SKColor, disabled As SKColor)
            Me.Primary = primary
            Me.Secondary = secondary
            Me.Muted = muted
            Me.Disabled = disabled
        End Sub

        ''' <summary>
        ''' These four read-only properties never change after the constructor runs.
        ''' </summary>
        Friend ReadOnly Property Primary As SKColor
        Friend ReadOnly Property Secondary As SKColor
        Friend ReadOnly Property Muted As SKColor
        Friend ReadOnly Property Disabled As SKColor

    End Class
End Namespace
