Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Visualization

Namespace Rendering

    ''' <summary>
    ''' The result of planning one chart: its definition, the foundation status and the primitives
    ''' the renderer draws.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartRenderPlan

        Private ReadOnly _primitives As DRAVOLIOChartVisualPrimitive()

        Friend Sub New(definition As DRAVOLIOChartDefinition,
                       status As DRAVOLIOChartFoundationStatus,
                       primitives As IEnumerable(Of DRAVOLIOChartVisualPrimitive))
            Me.Definition = definition
            Me.Status = status
            _primitives = If(primitives Is Nothing,
                             Array.Empty(Of DRAVOLIOChartVisualPrimitive)(),
                             primitives.Where(Function(p) p IsNot Nothing).ToArray())
        End Sub

        Friend ReadOnly Property Definition As DRAVOLIOChartDefinition
        Friend ReadOnly Property Status As DRAVOLIOChartFoundationStatus

        ''' <summary>The definition's chart kind, or Unknown without a definition.</summary>
        Friend ReadOnly Property ChartKind As DRAVOLIOChartKind
            Get
                Return If(Definition Is Nothing, DRAVOLIOChartKind.Unknown, Definition.ChartKind)
            End Get
        End Property

        ''' <summary>A copy of the primitives in drawing order.</summary>
        Friend ReadOnly Property Primitives As DRAVOLIOChartVisualPrimitive()
            Get
                Return DirectCast(_primitives.Clone(), DRAVOLIOChartVisualPrimitive())
            End Get
        End Property

        ''' <summary>True when the plan is Ready and has something to draw.</summary>
        Friend ReadOnly Property ReadyForDashboardChart As Boolean
            Get
                Return Status = DRAVOLIOChartFoundationStatus.Ready AndAlso _primitives.Length > 0
            End Get
        End Property

    End Class

End Namespace
