Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Visualization

    ''' <summary>
    ''' Immutable description of a chart: kind, titles and series. The series list is copied on
    ''' construction, so later edits by the caller do not reach it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartDefinition

        Friend Sub New(chartKind As DRAVOLIOChartKind,
                       title As String,
                       series As IEnumerable(Of DRAVOLIOChartSeries),
                       xAxisTitle As String,
                       yAxisTitle As String,
                       donutInnerRadiusRatio As Double)
            Me.ChartKind = chartKind
            Me.Title = If(title, String.Empty)
            Me.Series = If(series Is Nothing, New List(Of DRAVOLIOChartSeries)(), New List(Of DRAVOLIOChartSeries)(series)).AsReadOnly()
            Me.DonutInnerRadiusRatio = donutInnerRadiusRatio
        End Sub

        Friend ReadOnly Property ChartKind As DRAVOLIOChartKind
        Friend ReadOnly Property Title As String
        Friend ReadOnly Property Series As IReadOnlyList(Of DRAVOLIOChartSeries)
        ''' <summary>
        ''' Hole size of a donut as a share of its radius; renderers clamp it.
        ''' </summary>
        Friend ReadOnly Property DonutInnerRadiusRatio As Double

    End Class

End Namespace
