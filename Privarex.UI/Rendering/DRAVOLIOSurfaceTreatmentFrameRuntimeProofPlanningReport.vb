Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The frame runtime proof plans: one per proof consumer and registered material profile.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport

        ''' <summary>One planned (consumer, material) pair and its planning status.</summary>
        Friend NotInheritable Class Plan
            Friend Sub New(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind, materialKey As String, status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus)
                Me.ConsumerKind = consumerKind
                ' Nothing and empty keys are both stored as "", so they count as one material in
                ' MaterialProfileCoverageCount.
                Me.MaterialKey = If(materialKey, String.Empty)
                Me.Status = status
            End Sub

            Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
            Friend ReadOnly Property MaterialKey As String
            Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus

            ''' <summary>
            ''' Only PlannedLowRiskFrameRuntimeProof is low risk; both blocked statuses and any
            ''' other value are not.
            ''' </summary>
            Friend ReadOnly Property IsLowRisk As Boolean
                Get
                    Return Status = DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningStatus.PlannedLowRiskFrameRuntimeProof
                End Get
            End Property
        End Class

        ''' <summary>
        ''' A fixed snapshot taken at construction in which every element is non-Nothing.
        ''' </summary>
        Private ReadOnly _plans As Plan()

        Friend Sub New(plans As IEnumerable(Of Plan))
            ' ToArray enumerates the input once, here. A lazy query is not re-run later, and later
            ' changes to a source list do not reach the report.
            _plans = If(plans Is Nothing, Array.Empty(Of Plan)(), plans.Where(Function(p) p IsNot Nothing).ToArray())
        End Sub

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _plans.Length
            End Get
        End Property

        Friend ReadOnly Property LowRiskFrameRuntimeProofPlanCount As Integer
            Get
                Return _plans.Count(Function(p) p.IsLowRisk)
            End Get
        End Property

        ''' <summary>How many distinct materials the plans cover.</summary>
        Friend ReadOnly Property MaterialProfileCoverageCount As Integer
            Get
                ' Keys that differ only in case count once, so "Ice" and "ice" give 1. A material
                ' planned for several consumers also counts once: 4 consumers and 5 materials give
                ' 5 here, while EntryCount is 20.
                Return _plans.Select(Function(p) p.MaterialKey).Distinct(StringComparer.OrdinalIgnoreCase).Count()
            End Get
        End Property

        Friend ReadOnly Property ReadyForFutureFrameRuntimeProofPlanning As Boolean
            Get
                ' An empty report is not ready. A single blocked plan among 20 makes the result
                ' False.
                Return _plans.Length > 0 AndAlso LowRiskFrameRuntimeProofPlanCount = _plans.Length
            End Get
        End Property

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
            Get
                ' All over no plans returns True, so an empty report counts as excluding
                ' interactive controls.
                Return _plans.All(Function(p) DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(p.ConsumerKind))
            End Get
        End Property

        ''' <summary>
        ''' True when any plan for the consumer is low risk, even if its other materials are
        ''' blocked.
        ''' </summary>
        Friend Function ContainsLowRiskPlanFor(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
            Return _plans.Any(Function(p) p.ConsumerKind = consumerKind AndAlso p.IsLowRisk)
        End Function

    End Class

End Namespace
