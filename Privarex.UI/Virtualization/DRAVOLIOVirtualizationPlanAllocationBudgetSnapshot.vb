Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' Allocation facts of one virtualized items controller after a series of plan updates: how
    ''' many updates ran, the largest realized range, the leases created and reused, and the
    ''' capacities its reusable scratch lists grew to.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationPlanAllocationBudgetSnapshot

        Friend Sub New(planUpdateCount As Integer, planMaxRealizedCount As Integer, createdLeaseCount As Integer, reusedLeaseCount As Integer, staleIndexesScratchCapacity As Integer, requestsScratchCapacity As Integer)
            Me.PlanUpdateCount = Math.Max(0, planUpdateCount)
            Me.PlanMaxRealizedCount = Math.Max(0, planMaxRealizedCount)
            Me.CreatedLeaseCount = Math.Max(0, createdLeaseCount)
            Me.StaleIndexesScratchCapacity = Math.Max(0, staleIndexesScratchCapacity)
            Me.RequestsScratchCapacity = Math.Max(0, requestsScratchCapacity)
        End Sub

        Friend ReadOnly Property PlanUpdateCount As Integer
        Friend ReadOnly Property PlanMaxRealizedCount As Integer
        Friend ReadOnly Property CreatedLeaseCount As Integer
        Friend ReadOnly Property StaleIndexesScratchCapacity As Integer
        Friend ReadOnly Property RequestsScratchCapacity As Integer

        ''' <summary>
        ''' Within budget when at least one update ran and no more than maxPlanUpdates did, the
        ''' realized range and both scratch lists stayed within maxRealizedPerPlan, and no more
        ''' than maxCreatedLeases leases were created (the rest were reused).
        ''' </summary>
        Friend Function IsWithinBudget(maxPlanUpdates As Integer, maxRealizedPerPlan As Integer, maxCreatedLeases As Integer) As Boolean
            Return PlanUpdateCount > 0 AndAlso
                PlanUpdateCount <= maxPlanUpdates AndAlso
                PlanMaxRealizedCount <= maxRealizedPerPlan AndAlso
                StaleIndexesScratchCapacity <= maxRealizedPerPlan AndAlso
                RequestsScratchCapacity <= maxRealizedPerPlan AndAlso
                CreatedLeaseCount <= maxCreatedLeases
        End Function

    End Class

End Namespace
