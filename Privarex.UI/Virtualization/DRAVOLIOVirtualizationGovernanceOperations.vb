' Defines the input and the outcome of a benchmark that proves virtualization realizes only a
' bounded window of a large item set. A scenario records the item count, estimated item extent,
' viewport size, scroll target and overscan, and it clamps counts to non-negative values. A result
' pairs a scenario with the measured realization counts, timing and a diagnostics snapshot. From
' the scenario it derives an upper bound on how many items may be realized, and it passes only
' when that bound holds, the scroll target was reached and the snapshot agrees with the recorded
' counts.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Virtualization

    ''' <summary>
    ''' Internal true-100k benchmark scenario contract for bounded realization proof.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkScenario

        ''' <summary>
        ''' Clamps the count, target and overscan to zero or more but does not check them further.
        ''' TargetIndex is not limited by ItemCount, and EstimatedItemExtentPx is stored unchanged,
        ''' so bad values are reported through IsValid instead of by throwing.
        ''' </summary>
        Friend Sub New(id As String,
                       itemCount As Integer,
                       estimatedItemExtentPx As Single,
                       viewportExtentPx As Single,
                       targetIndex As Integer,
                       Optional overscanItemCount As Integer = 2,
                       Optional extentStrategy As DRAVOLIOVirtualizationExtentStrategy =
                           DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            _Id = If(id, String.Empty).Trim()
            _ItemCount = Math.Max(0, itemCount)
            _EstimatedItemExtentPx = estimatedItemExtentPx
            _ViewportExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx)
            _TargetIndex = Math.Max(0, targetIndex)
            _OverscanItemCount = Math.Max(0, overscanItemCount)
            _ExtentStrategy = extentStrategy
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property ItemCount As Integer
        Friend ReadOnly Property EstimatedItemExtentPx As Single
        Friend ReadOnly Property ViewportExtentPx As Single
        Friend ReadOnly Property TargetIndex As Integer
        Friend ReadOnly Property OverscanItemCount As Integer
        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy

        ''' <summary>
        ''' Needs a non-blank id, at least one item, finite positive extents, and an extent strategy
        ''' that is a declared enum member. This rejects integers cast to the enum type that name no
        ''' member.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return Id.Length > 0 AndAlso
                       ItemCount > 0 AndAlso
                       DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(EstimatedItemExtentPx) AndAlso
                       DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(ViewportExtentPx) AndAlso
                       [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), ExtentStrategy)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Internal benchmark result contract that records both speed and bounded realization facts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkResult

        ''' <summary>
        ''' Stores the measured facts with counts and ticks clamped to zero or more. The scenario
        ''' and diagnostics may be Nothing, and the derived properties then return 0 or False
        ''' instead of throwing.
        ''' </summary>
        Friend Sub New(scenario As DRAVOLIOVirtualizationBenchmarkScenario,
                       realizedCount As Integer,
                       measurementCount As Integer,
                       measurementRevision As Integer,
                       elapsedTicks As Long,
                       scrollRequestCorrect As Boolean,
                       realizedRangeContainsTarget As Boolean,
                       diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot)
            _Scenario = scenario
            _RealizedCount = Math.Max(0, realizedCount)
            _MeasurementCount = Math.Max(0, measurementCount)
            _MeasurementRevision = Math.Max(0, measurementRevision)
            _ElapsedTicks = Math.Max(0L, elapsedTicks)
            _ScrollRequestCorrect = scrollRequestCorrect
            _RealizedRangeContainsTarget = realizedRangeContainsTarget
            _Diagnostics = diagnostics
        End Sub

        Friend ReadOnly Property Scenario As DRAVOLIOVirtualizationBenchmarkScenario
        Friend ReadOnly Property RealizedCount As Integer
        Friend ReadOnly Property MeasurementCount As Integer
        Friend ReadOnly Property MeasurementRevision As Integer
        Friend ReadOnly Property ElapsedTicks As Long
        Friend ReadOnly Property ScrollRequestCorrect As Boolean
        Friend ReadOnly Property RealizedRangeContainsTarget As Boolean
        Friend ReadOnly Property Diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot

        ''' <summary>
        ''' The bound is the number of items that fit the viewport, rounded up, plus the overscan on
        ''' both sides, plus a slack of 4. For example, a 600 px viewport, 24 px items and overscan
        ''' 2 give 25 + 4 + 4 = 33, and a 610 px viewport gives ceiling(25.42) = 26, so 34.
        ''' </summary>
        Friend ReadOnly Property ExpectedMaxRealizedCount As Integer
            Get
                If Scenario Is Nothing OrElse Not Scenario.IsValid Then
                    Return 0
                End If

                Return Math.Max(1,
                                CInt(Math.Ceiling(Scenario.ViewportExtentPx / Scenario.EstimatedItemExtentPx)) +
                                (Scenario.OverscanItemCount * 2) +
                                4)
            End Get
        End Property

        ''' <summary>
        ''' This is a plain division that does not depend on IsValid. For example, 33 realized items
        ''' out of 100000 gives 0.00033.
        ''' </summary>
        Friend ReadOnly Property RealizedToLogicalItemRatio As Single
            Get
                If Scenario Is Nothing OrElse Scenario.ItemCount <= 0 Then
                    Return 0.0F
                End If

                Return CSng(RealizedCount) / CSng(Scenario.ItemCount)
            End Get
        End Property

        ''' <summary>
        ''' Realization must be non-empty, within the bound and strictly below the item count. For
        ''' example, a 10-item scenario that realizes all 10 items fails even if 10 is within the
        ''' bound.
        ''' </summary>
        Friend ReadOnly Property IsBoundedRealizationProof As Boolean
            Get
                If Scenario Is Nothing OrElse Not Scenario.IsValid Then
                    Return False
                End If

                Return RealizedCount > 0 AndAlso
                       RealizedCount <= ExpectedMaxRealizedCount AndAlso
                       RealizedCount < Scenario.ItemCount
            End Get
        End Property

        ''' <summary>
        ''' Besides the scroll and bound checks, the snapshot's item count, measurement count and
        ''' measurement revision must each equal the scenario's or the recorded values. A result
        ''' whose numbers drifted from the diagnostics therefore fails.
        ''' </summary>
        Friend ReadOnly Property Passed As Boolean
            Get
                If Scenario Is Nothing OrElse Not Scenario.IsValid OrElse Diagnostics Is Nothing Then
                    Return False
                End If

                Return ScrollRequestCorrect AndAlso
                       RealizedRangeContainsTarget AndAlso
                       IsBoundedRealizationProof AndAlso
                       Diagnostics.ItemCount = Scenario.ItemCount AndAlso
                       Diagnostics.MeasurementCount = MeasurementCount AndAlso
                       Diagnostics.MeasurementRevision = MeasurementRevision
            End Get
        End Property

    End Class

End Namespace
