Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace Verification

    ''' <summary>
    ''' Read model of the render-verification inventory: catalog counts plus the metric and fact
    ''' rows built from them. Counts are clamped at zero; null rows are dropped.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationInventorySnapshot

        ''' <summary>
        ''' Holds the render-verification inventory as four counts and two row lists, fixed once
        ''' built. Negative counts are stored as zero, so a count of -3 reads 0. A Nothing metric or
        ''' fact sequence becomes an empty list, and null rows are removed before the rest are
        ''' copied into read-only collections, so later changes to the caller's sequences do not
        ''' reach the snapshot. The counts are stored as given and are not checked against the row
        ''' lists.
        ''' </summary>
        Friend Sub New(targetCount As Integer,
                       scenarioCount As Integer,
                       componentKeyCount As Integer,
                       registeredSceneCount As Integer,
                       metrics As IEnumerable(Of DRAVOLIORenderVerificationInventoryMetric),
                       facts As IEnumerable(Of DRAVOLIORenderVerificationInventoryFact))
            Me.TargetCount = Math.Max(0, targetCount)
            Me.ScenarioCount = Math.Max(0, scenarioCount)
            Me.ComponentKeyCount = Math.Max(0, componentKeyCount)
            Me.RegisteredSceneCount = Math.Max(0, registeredSceneCount)
            Me.Metrics = New ReadOnlyCollection(Of DRAVOLIORenderVerificationInventoryMetric)(If(metrics, Array.Empty(Of DRAVOLIORenderVerificationInventoryMetric)()).Where(Function(metric) metric IsNot Nothing).ToList())
            Me.Facts = New ReadOnlyCollection(Of DRAVOLIORenderVerificationInventoryFact)(If(facts, Array.Empty(Of DRAVOLIORenderVerificationInventoryFact)()).Where(Function(fact) fact IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property TargetCount As Integer
        Friend ReadOnly Property ScenarioCount As Integer
        Friend ReadOnly Property ComponentKeyCount As Integer
        Friend ReadOnly Property RegisteredSceneCount As Integer
        Friend ReadOnly Property Metrics As IReadOnlyList(Of DRAVOLIORenderVerificationInventoryMetric)
        Friend ReadOnly Property Facts As IReadOnlyList(Of DRAVOLIORenderVerificationInventoryFact)

    End Class

End Namespace
