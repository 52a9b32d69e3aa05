Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Virtualization

    ''' <summary>
    ''' Summary of one benchmark run: how many scenarios ran and passed, the largest logical item
    ''' count and the slowest scenario. Ready for commercial proof when at least one scenario ran and
    ''' every one passed its bounded-realization proof.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkSummary

        Friend Sub New(results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult))
            Me.Results = New ReadOnlyCollection(Of DRAVOLIOVirtualizationBenchmarkResult)(If(results, Array.Empty(Of DRAVOLIOVirtualizationBenchmarkResult)()).Where(Function(result) result IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property Results As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)

        Friend ReadOnly Property ScenarioCount As Integer
            Get
                Return Results.Count
            End Get
        End Property

        Friend ReadOnly Property PassedCount As Integer
            Get
                Return Results.Where(Function(result) result.Passed).Count()
            End Get
        End Property

        Friend ReadOnly Property MaxLogicalItemCount As Integer
            Get
                Return If(Results.Count = 0, 0, Results.Max(Function(result) If(result.Scenario Is Nothing, 0, result.Scenario.ItemCount)))
            End Get
        End Property

        Friend ReadOnly Property IsCommercialProofReady As Boolean
            Get
                Return ScenarioCount > 0 AndAlso PassedCount = ScenarioCount
            End Get
        End Property

    End Class

End Namespace
