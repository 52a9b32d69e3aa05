Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Toast title and message colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastTextTheme

        ''' <summary>
        ''' Stores the title colour, then the message colour, as given. Both are SKColor, so the
        ''' compiler cannot catch the two being passed in reverse.
        ''' </summary>
        Friend Sub New(title As SKColor,
                       message As SKColor)
            _Title = title
            _Message = message
        End Sub

        Friend ReadOnly Property Title As SKColor
        Friend ReadOnly Property Message As SKColor

    End Class
End Namespace
