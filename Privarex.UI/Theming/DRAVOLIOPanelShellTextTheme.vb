Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Panel shell text tones, stored as given.
    ''' </summary>
    Friend Structure DRAVOLIOPanelShellTextTheme

        ''' <summary>
        ''' Assigns the five text tones to ReadOnly fields in the order received; every parameter is
        ''' an SKColor, so swapped arguments compile silently.
        ''' </summary>
        Friend Sub New(title As SKColor,
                       subtitle As SKColor,
                       detail As SKColor,
                       icon As SKColor,
                       accent As SKColor)
            Me.Title = title
            Me.Subtitle = subtitle
            Me.Detail = detail
            Me.Icon = icon
            Me.Accent = accent
        End Sub

        ''' <summary>
        ''' This is a Structure, so assigning an instance copies all five colours, and a default
        ''' instance holds the SKColor default in each field.
        ''' </summary>
        Friend ReadOnly Title As SKColor
        Friend ReadOnly Subtitle As SKColor
        Friend ReadOnly Detail As SKColor
        Friend ReadOnly Icon As SKColor
        Friend ReadOnly Accent As SKColor

    End Structure
End Namespace
