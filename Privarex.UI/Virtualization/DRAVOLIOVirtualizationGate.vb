' Validates one set of virtualization options and returns a readiness report of every problem
' found. Null options short-circuit with a single finding; otherwise each field check runs
' independently, so one report can carry several findings. The report echoes the option values as
' given, even when they are invalid.
Namespace Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationGate
        Friend Const MissingOptionsCode As String = "DRAVOLIOVirtualization.MissingOptions"
        Friend Const InvalidEstimatedExtentCode As String = "DRAVOLIOVirtualization.InvalidEstimatedExtent"
        Friend Const InvalidItemCountCode As String = "DRAVOLIOVirtualization.InvalidItemCount"
        Friend Const InvalidOverscanCode As String = "DRAVOLIOVirtualization.InvalidOverscan"
        Friend Const InvalidAxisCode As String = "DRAVOLIOVirtualization.InvalidAxis"
        Friend Const InvalidExtentStrategyCode As String = "DRAVOLIOVirtualization.InvalidExtentStrategy"

        Private Sub New()
        End Sub

        Friend Shared Function Evaluate(options As DRAVOLIOVirtualizationOptions) As DRAVOLIOVirtualizationReadinessReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            ' With null options, the report carries zero count, extent and overscan, and
            ' EstimatedWithMeasuredOverrides as its strategy.
            If options Is Nothing Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    MissingOptionsCode,
                    "Virtualization options are required.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return New DRAVOLIOVirtualizationReadinessReport(
                    0,
                    0.0F,
                    0,
                    findings,
                    DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            End If

            ' Zero items is accepted; only a negative count is rejected.
            If options.ItemCount < 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidItemCountCode,
                    "Item count must not be negative.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Unlike the item count, zero is rejected here as well.
            If Not DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(options.EstimatedItemExtentPx) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidEstimatedExtentCode,
                    "Estimated item extent must be a finite value greater than zero.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            If options.OverscanItemCount < 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidOverscanCode,
                    "Overscan count must not be negative.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' IsDefined rejects integers cast into the enum that match no named member. Such casts
            ' compile and run without error, so the check has to be explicit.
            If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), options.Axis) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidAxisCode,
                    "Virtualization axis must be a defined DRAVOLIOVirtualizationAxis value.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), options.ExtentStrategy) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    InvalidExtentStrategyCode,
                    "Virtualization extent strategy must be a defined DRAVOLIOVirtualizationExtentStrategy value.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' The report is built even when findings exist, so callers must inspect the findings
            ' rather than assume the echoed values are usable.
            Return New DRAVOLIOVirtualizationReadinessReport(
                options.ItemCount,
                options.EstimatedItemExtentPx,
                options.OverscanItemCount,
                findings,
                options.ExtentStrategy)
        End Function
    End Class
End Namespace
