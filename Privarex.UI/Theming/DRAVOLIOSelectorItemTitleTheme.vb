Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selector item title text and divider colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSelectorItemTitleTheme

        ''' <summary>
        ''' Stores the title text colour and the divider colour as given, without checks.
        ''' </summary>
        Friend Sub New(textColor As SKColor,
                       dividerColor As SKColor)
            _TextColor = textColor
            _DividerColor = dividerColor
        End Sub

        ''' <summary>
        ''' Both are read-only and set only in the constructor.
        ''' </summary>
        Friend ReadOnly Property TextColor As SKColor
        Friend ReadOnly Property DividerColor As SKColor

    End Class
End Namespace
