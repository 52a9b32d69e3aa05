Option Strict On
Option Explicit On

Imports Privarex.UI.Visualization

Namespace Rendering

    ''' <summary>
    ''' One drawable piece of a chart in pixel coordinates: a bar, a line segment or point, a
    ''' pie or donut slice, or a KPI value or trend. Slice angles are degrees clockwise from three
    ''' o'clock.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartVisualPrimitive

        Friend Sub New(kind As DRAVOLIOChartVisualPrimitiveKind,
                       label As String,
                       value As Double,
                       x As Double,
                       y As Double,
                       x2 As Double,
                       y2 As Double,
                       width As Double,
                       height As Double,
                       startAngleDegrees As Double,
                       sweepAngleDegrees As Double,
                       innerRadius As Double,
                       outerRadius As Double)
            Me.Kind = kind
            Me.Label = If(label, String.Empty)
            Me.Value = value
            Me.X = x
            Me.Y = y
            Me.X2 = x2
            Me.Y2 = y2
            Me.Width = width
            Me.Height = height
            Me.StartAngleDegrees = startAngleDegrees
            Me.SweepAngleDegrees = sweepAngleDegrees
            Me.InnerRadius = innerRadius
            Me.OuterRadius = outerRadius
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOChartVisualPrimitiveKind
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Value As Double
        ''' <summary>Start point; the top-left corner of a bar; the centre of a slice.</summary>
        Friend ReadOnly Property X As Double
        Friend ReadOnly Property Y As Double
        ''' <summary>End point of a segment; the bottom-right corner of a bar.</summary>
        Friend ReadOnly Property X2 As Double
        Friend ReadOnly Property Y2 As Double
        Friend ReadOnly Property Width As Double
        Friend ReadOnly Property Height As Double
        Friend ReadOnly Property StartAngleDegrees As Double
        Friend ReadOnly Property SweepAngleDegrees As Double
        Friend ReadOnly Property InnerRadius As Double
        Friend ReadOnly Property OuterRadius As Double

    End Class

End Namespace
