Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Panel shell shadow layers and the rim highlight, stored as given.
    ''' </summary>
    Friend Structure DRAVOLIOPanelShellShadowTheme

        Friend Sub New(base As SKColor,
                       ambient As SKColor,
                       contact As SKColor,
                       highlight As SKColor)
            Me.Base = base
            Me.Ambient = ambient
            Me.Contact = contact
        End Sub

        Friend ReadOnly Base As SKColor
        Friend ReadOnly Ambient As SKColor
        Friend ReadOnly Contact As SKColor

    End Structure
End Namespace
