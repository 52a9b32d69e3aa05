Option Strict On
Option Explicit On

Namespace Visualization

    ''' <summary>
    ''' The plot area a chart is laid out in, in pixels.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartViewport

        Friend Sub New(left As Single, top As Single, width As Single, height As Single)
            Me.Left = left
            Me.Top = top
            Me.Width = width
            Me.Height = height
        End Sub

        Friend ReadOnly Property Left As Single
        Friend ReadOnly Property Top As Single
        Friend ReadOnly Property Width As Single
        Friend ReadOnly Property Height As Single

    End Class

End Namespace
