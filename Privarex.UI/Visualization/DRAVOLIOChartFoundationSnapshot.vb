Option Strict On
Option Explicit On

Imports Privarex.UI.Rendering

Namespace Visualization

    ''' <summary>
    ''' Facts of one chart foundation run: how many render plans were built, how many are ready,
    ''' how many primitives they hold, and how many ready plans each chart kind has.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartFoundationSnapshot

        Friend Sub New(sourceName As String, plans As IEnumerable(Of DRAVOLIOChartRenderPlan))
            Me.SourceName = If(sourceName, String.Empty).Trim()
            If plans Is Nothing Then Return
            For Each plan As DRAVOLIOChartRenderPlan In plans
                If plan Is Nothing Then Continue For
                PlanCount += 1
                If Not plan.ReadyForDashboardChart Then Continue For
                ReadyPlanCount += 1
                PrimitiveCount += plan.Primitives.Length
                Select Case plan.ChartKind
                    Case DRAVOLIOChartKind.Line : LineChartCount += 1
                    Case DRAVOLIOChartKind.Bar : BarChartCount += 1
                    Case DRAVOLIOChartKind.Pie : PieChartCount += 1
                    Case DRAVOLIOChartKind.Donut : DonutChartCount += 1
                    Case DRAVOLIOChartKind.Kpi : KpiChartCount += 1
                    Case DRAVOLIOChartKind.Sparkline : SparklineChartCount += 1
                End Select
            Next
        End Sub

        Friend ReadOnly Property SourceName As String
        Friend ReadOnly Property PlanCount As Integer
        Friend ReadOnly Property ReadyPlanCount As Integer

        ''' <summary>Primitives of the ready plans.</summary>
        Friend ReadOnly Property PrimitiveCount As Integer
        Friend ReadOnly Property LineChartCount As Integer
        Friend ReadOnly Property BarChartCount As Integer
        Friend ReadOnly Property PieChartCount As Integer
        Friend ReadOnly Property DonutChartCount As Integer
        Friend ReadOnly Property KpiChartCount As Integer
        Friend ReadOnly Property SparklineChartCount As Integer

        ''' <summary>
        ''' Ready when every plan is ready and each of the six dashboard chart kinds has one.
        ''' </summary>
        Friend ReadOnly Property ReadyForDashboardVisualizationFoundation As Boolean
            Get
                Return PlanCount > 0 AndAlso
                    ReadyPlanCount = PlanCount AndAlso
                    LineChartCount > 0 AndAlso
                    BarChartCount > 0 AndAlso
                    PieChartCount > 0 AndAlso
                    DonutChartCount > 0 AndAlso
                    KpiChartCount > 0 AndAlso
                    SparklineChartCount > 0
            End Get
        End Property

    End Class

End Namespace
