Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Group box title colours.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGroupBoxTextTheme

        ''' <summary>
        ''' The disabled title colour is its own argument and is not derived from the normal title
        ''' colour.
        ''' </summary>
        Friend Sub New(title As SKColor,
                       titleDisabled As SKColor)
            _Title = title
            _TitleDisabled = titleDisabled
        End Sub

        Friend ReadOnly Property Title As SKColor
        Friend ReadOnly Property TitleDisabled As SKColor

    End Class
End Namespace
