Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Title plate visuals for the soft, premium and strong strengths.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOGroupBoxTitlePlateTheme

        ''' <summary>
        ''' Unlike the recipe classes, this constructor has no null checks, so any of the three
        ''' strength visuals may be Nothing.
        ''' </summary>
        Friend Sub New(soft As GroupBoxTitlePlateVisualTheme,
                       premium As GroupBoxTitlePlateVisualTheme,
                       strong As GroupBoxTitlePlateVisualTheme)
            _Soft = soft
            _Premium = premium
            _Strong = strong
        End Sub

        ''' <summary>
        ''' Code reading a strength should be ready for Nothing, since construction does not rule it
        ''' out.
        ''' </summary>
        Friend ReadOnly Property Soft As GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Property Premium As GroupBoxTitlePlateVisualTheme
        Friend ReadOnly Property Strong As GroupBoxTitlePlateVisualTheme

    End Class
End Namespace
